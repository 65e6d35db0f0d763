' Adds three private fields to the partial Pdv_Data class and defines Totales, a holder of four
' decimal amounts.
Imports System.Data.SqlClient
Imports CalraRen.Libreria_32.Funciones
Imports CalraRen.Libreria_32.cls
Imports CalraRen.Libreria_32
Imports CalraRen.Libreria_32.ValidSession

Partial Public Class Pdv_Data
    Dim strSQLQuery As String
    Dim strBKFile As String
    Dim rwPlu As DataRow
End Class

''' <summary>
''' Each field starts at zero in every new instance.
''' </summary>
Friend Class Totales
    Public SubCalc As Decimal = 0
    Public IvaCalc As Decimal = 0
    Public IepsCalc As Decimal = 0
    Public DscCalc As Decimal = 0
End Class
