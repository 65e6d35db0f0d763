''' <summary>
''' Holds two string settings; their DefaultValue attributes declare "0" only as metadata, so both
''' properties still start as Nothing.
''' </summary>
Public Class QueryPlus
    <ComponentModel.DefaultValue("0")> Public Property cat As String
    <ComponentModel.DefaultValue("0")> Public Property noNull As String
End Class
