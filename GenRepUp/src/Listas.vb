''' <summary>
''' Two plain property holders: one record for a sale type and one for a tax rate.
''' </summary>
Public Class TiposDeVenta
    Public Property Cve As Integer
    Public Property Des As String
    Public Property Tab As Integer
End Class

Public Class Iva
    Public Property Cve As String
    Public Property Porc As Decimal
End Class
