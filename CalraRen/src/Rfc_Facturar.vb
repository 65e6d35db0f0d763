' Prepares a billing session's initial state and gives color codes and two event and reason
' enumerations. PrepInitialData first loads the JSON configuration. It then sets the license, SQL
' server and year-based document paths, assigns the connection, and reads parameters and the
' version vector. It counts version flags to decide whether to go on and whether IEPS support is
' enabled. On failure it logs the session ID, IP and mDllMsg and returns False; otherwise it
' authorizes, reads concept 0000 and returns True.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Drawing.Imaging
Imports System.ComponentModel
Partial Public Class Rfc_Facturar
    Public Async Function PrepInitialData() As Task(Of Boolean)
        Dim errBase As Boolean = False

        ' A False result stops preparation before any module state is assigned.
        errBase = Await SubsFunc_Generic.ReadCFGJSONFile(False, "", False)
        If errBase = False Then
            SubsFunc_Generic.WriteErrorLog("SessionID: " & StrGUID & " -- " & Ip & " -- " & mDllMsg, False, Nothing)
            Return (False)
        End If

        modClaveLicencia = Vars.mStrRfcLic
        mstrSvrSql = Vars.mStrRfcSvrSQL
        mstrPswSql = "DB_PASSWORD"
        ' The year comes from today's date, so in 2025 mPathPdf ends with FE\Ventas\Pdf\2025\.
        modAno = CStr(Today.Year)
        mPathPdf = Vars.mPathDocs & "FE\Ventas\Pdf\" & modAno & "\"
        mPathCfd = Vars.mPathDocs & "FE\Ventas\Cfd\" & modAno & "\"
        Asignar_ConexionBD()
        'Asignar pathPDF y pathXML para apartado 2025
        Verificar_carpeta()
        Leer_Parametros()
        Leer_VectorVersion()
        'Validar licencia*lo dejo solo para los folios ilimitados ya que hacer diferente a mod 37 es complicado.
        intVer = 0
        intI = 1
        ' Counts "1" characters in positions 1 to 100 of mVersionBD. Mid returns an empty string
        ' past the end, so a shorter string just yields fewer matches.
        Do While intI <= 100
            If Mid(mVersionBD, intI, 1) = "1" Then
                intVer += 1
            End If
            intI += 1
        Loop
        ' For example, 50 flags pass this check but leave IEPS disabled, while 44 flags set
        ' mBolProcessError and return False.
        If intVer < 45 Then
            mDllMsg = "Versión no actualizada 45..."
            SubsFunc_Generic.WriteErrorLog("SessionID: " & StrGUID & " -- " & Ip & " -- " & mDllMsg, False, Nothing)
            mBolProcessError = True
            Return (False)
        End If

        bolIepsVersion = False
        If intVer >= 57 Then
            bolIepsVersion = True
        End If

        Autorizar_Sistema()
        Leer_Concepto0000()
        ' The Mid$ statement replaces only character 35 of mVecRfc with "0", in place, without
        ' changing its length.
        Mid$(mVecRfc, 35, 1) = "0"
        Return (True)
    End Function


End Class

''' <summary>
''' Holds HTML hex color strings. SIN_COLOR marks color removal, and IMAGEN is Nothing for picking a
''' color from an image.
''' </summary>
Friend Module ColorEnum

    Public Const AMARILLO As String = "#ffff00"
    Public Const AMARILLO_CLARO As String = "#ffffe0"
    Public Const AZUL As String = "#0000ff"
    Public Const AZUL_CLARO As String = "#add8e6"
    Public Const BLANCO As String = "#ffffff"
    Public Const CAFE As String = "#a52a2a"
    Public Const CAFE_CLARO As String = "#d2b48c"
    Public Const CYAN As String = "#00ffff"
    Public Const GRIS As String = "#808080"
    Public Const GRIS_CLARO As String = "#d3d3d3"
    Public Const MAGENTA As String = "#ff00ff"
    Public Const MORADO As String = "#800080"
    Public Const MORADO_CLARO As String = "#9370db"
    Public Const NARANJA As String = "#ffa600"
    Public Const NEGRO As String = "#000000"
    Public Const ROJO As String = "#ff0000"
    Public Const ROSA As String = "#ffc0cb"
    Public Const ROSA_CLARO As String = "#ffb6c1"
    Public Const VERDE As String = "#008000"
    Public Const VERDE_CLARO As String = "#90ee90"
    Public Const VIOLETA As String = "#ee82ee"

    Public Const SIN_COLOR As String = "SinColor"     ' Se usará cuando se requiera quitar el color.
    Public Const IMAGEN As String = Nothing      ' Se usará cuando se requiera una imagen para seleccionar un color; en este caso se selecciona un pixel antes de mandar el color.
End Module

''' <summary>
''' Each member's Description attribute carries Spanish display text that can be read through
''' reflection.
''' </summary>
Public Enum WebHook_Events
    <Description("Evento de creación de la orden")> NEW_ORDER
    <Description("Eventos de cancelación de pedidos")> ORDER_EVENT_CANCEL
    <Description("Otros eventos del pedido")> ORDER_OTHER_EVENT
    <Description("Eventos de aprobación del menú")> MENU_APPROVED
    <Description("Eventos de rechazo del menú")> MENU_REJECTED
    <Description("ste evento habilita el proceso de health check")> PING
    <Description("Este evento habilita el proceso información de conectividad de las tiendas. (Cuando deja o vuelve a estar disponible para operar)")> STORE_CONNECTIVITY
End Enum

''' <summary>
''' Lists order cancellation reasons, each with a Spanish Description.
''' </summary>
Public Enum Rappi_cancel_type
    <Description("Precio incorrecto en un producto.")> ITEM_WRONG_PRICE
    <Description("Producto no encontrado.")> ITEM_NOT_FOUND
    <Description("Producto no disponible.")> ITEM_OUT_OF_STOCK
    <Description("Falta informacion en orden.")> ORDER_MISSING_INFORMATION
    <Description("Falta informacion en direccion de orden.")> ORDER_MISSING_ADDRESS_INFORMATION
    <Description("Total de orden incorrecto.")> ORDER_TOTAL_INCORRECT
End Enum
