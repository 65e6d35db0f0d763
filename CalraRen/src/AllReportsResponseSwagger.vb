''' <summary>
''' Groups string header fields, an integer count and a reportsVector string with a list of
''' AllReportsDataSwagger entries holding per-report data.
''' </summary>
Public Class AllReportsResponseSwagger
    Public Property cliente As String
    Public Property sucursal As String
    Public Property descripcion As String
    Public Property horaCreacion As String
    Public Property generateReportsVersion As String
    Public Property count As Integer
    Public Property reportsVector As String
    Public Property allReportsData As List(Of AllReportsDataSwagger)
End Class
