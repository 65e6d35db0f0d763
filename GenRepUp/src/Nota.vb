''' <summary>
''' Property holders for placing an order and for the results of report, data, statistics and status
''' calls. An OrdenarNota carries the order totals plus nested lists of PluOrden lines, PagoOrden
''' payments and ClienteOrden records, and OrdenarResponse holds the result of the order.
''' StatsResponse is the only class with behaviour: its DeepCopy gives an independent duplicate,
''' including its DataSet.
''' </summary>
Public Class OrdenarNota
    Public Property nota As String
    Public Property mesero As String
    Public Property cajero As String
    Public Property subtotal As Decimal
    Public Property iva As Decimal
    Public Property creditos As Decimal
    Public Property cambio As Decimal
    Public Property tipoVenta As Integer
    Public Property staAbierto As String
    Public Property produccion As Boolean
    Public Property folioPaypal As String
    ''' <summary>
    ''' These lists have no initializer, so they are Nothing on a new instance until a caller
    ''' assigns them, and code must check for that before iterating.
    ''' </summary>
    Public Property cliente As List(Of ClienteOrden)
    Public Property plus As List(Of PluOrden)
    Public Property pagos As List(Of PagoOrden)
End Class

Public Class PluOrden
    Public Property plu As String
    Public Property cantidad As Decimal
    Public Property unitario As Decimal
    Public Property subTotal As Decimal
    Public Property iva As Decimal
    Public Property tablaIva As String
End Class

Public Class PagoOrden
    Public Property plu As String
    Public Property unitario As Decimal
End Class

Public Class ClienteOrden
    Public Property clave As String
    Public Property nombre As String
    Public Property domicilio As String
    Public Property colonia As String
    Public Property ciudad As String
    Public Property cp As String
    Public Property correo As String
    Public Property tel As String
    Public Property cel As String
    Public Property memo1 As String
    Public Property memo2 As String
    Public Property memo3 As String
    Public Property memo4 As String
End Class

Public Class OrdenarResponse
    Public Property status As String
    Public Property msg As String
    Public Property nota As String
    Public Property folio As String
    Public Property time As DateTime
End Class


Public Class ReportsResponse
    Public Property status As String
    Public Property msg As String
    ''' <summary>
    ''' This property is Boolean here, while StatsResponse declares a property with the same name as
    ''' Integer.
    ''' </summary>
    Public Property sucess As Boolean
    Public Property data As DataSet
    Public Property fileName As String
    Public Property pdfFile64 As String
End Class

Public Class dataGetResponse
    Public Property status As String
    Public Property datasetPdv As String
End Class

Public Class StatsResponse
    Public Property status As Integer
    Public Property sucess As Integer
    Public Property msg As String
    Public Property creationdatetimeUTC As DateTime
    Public Property client As Integer
    Public Property site As Integer
    Public Property sitename As String
    Public Property salesdate As DateTime
    Public Property system As Integer
    Public Property now As Integer
    Public Property generatereportsversion As String
    Public Property elapsedTime As Integer
    Public Property newSalesDate As Integer
    Public Property newSalesYear As Integer
    Public Property yearToCalculate As Integer
    Public Property timeZoneOffset As String
    Public Property isBatch As Integer
    Public Property batchId As Integer
    Public Property osVersion As String
    Public Property netVersion As String
    Public Property pdvVersion As String
    Public Property backendPdvVersion As String
    Public Property totalHashTime As Double
    Public Property totalDataByteSize As Long
    ''' <summary>
    ''' This is the only mutable reference held by StatsResponse, which is why DeepCopy handles it
    ''' differently from the other properties.
    ''' </summary>
    Public Property data As DataSet

    ''' <summary>
    ''' Builds a new instance and assigns each property by hand, so any property added to the class
    ''' also needs a line here, or the copy keeps its default value. Strings and numbers are
    ''' assigned directly, which is enough because strings are immutable.
    ''' </summary>
    Public Function DeepCopy() As StatsResponse
        Dim c As New StatsResponse
        c.status = Me.status
        c.sucess = Me.sucess
        c.msg = Me.msg
        c.creationdatetimeUTC = Me.creationdatetimeUTC
        c.client = Me.client
        c.site = Me.site
        c.sitename = Me.sitename
        c.salesdate = Me.salesdate
        c.system = Me.system
        c.now = Me.now
        c.generatereportsversion = Me.generatereportsversion
        c.elapsedTime = Me.elapsedTime
        c.newSalesDate = Me.newSalesDate
        c.newSalesYear = Me.newSalesYear
        c.yearToCalculate = Me.yearToCalculate
        c.timeZoneOffset = Me.timeZoneOffset
        c.isBatch = Me.isBatch
        c.batchId = Me.batchId
        c.osVersion = Me.osVersion
        c.netVersion = Me.netVersion
        c.pdvVersion = Me.pdvVersion
        c.backendPdvVersion = Me.backendPdvVersion
        c.totalHashTime = Me.totalHashTime
        c.totalDataByteSize = Me.totalDataByteSize
        ' When data is Nothing, the copy's data also stays Nothing, and this check avoids calling
        ' Copy on a null reference.
        If Me.data IsNot Nothing Then
            ' DataSet.Copy duplicates the schema and the rows, so editing the copy's tables leaves
            ' the original untouched, whereas plain assignment would share one DataSet.
            c.data = Me.data.Copy()
        End If
        Return c
    End Function
End Class

Public Class StatusResponse
    Public Property status As Integer
    Public Property msg As String
    Public Property client As Integer
    Public Property clientName As String
    Public Property site As Integer
    Public Property siteName As String
End Class
