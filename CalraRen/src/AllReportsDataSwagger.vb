''' <summary>
''' Pairs an integer report id with its ReportsResponse data, forming one list entry.
''' </summary>
Public Class AllReportsDataSwagger
    Public Property reportid As Integer
    Public Property reportdata As ReportsResponse
End Class
