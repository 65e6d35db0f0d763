''' <summary>
''' Pairs an integer report identifier with its ReportsResponse data, forming the elements of the
''' allReportsData list.
''' </summary>
Public Class AllReportsDataSwagger
    Public Property reportid As Integer
    Public Property reportdata As ReportsResponse
End Class
