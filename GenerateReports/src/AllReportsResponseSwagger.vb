''' <summary>
''' Holds a response made of text fields, with horaCreacion stored as a string, an integer count,
''' the reportsVector string, and the allReportsData list of per-report entries.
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
