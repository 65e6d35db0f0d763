' Two string properties; DefaultValue declares "0" as default without assigning it, so both start
' as Nothing.
Imports System.ComponentModel

Public Class QueryPlus

    <DefaultValue("0")>
    Public Property cat As String

    <DefaultValue("0")>
    Public Property noNull As String

End Class
