' Lists HTTP methods, each carrying its verb text in a Description attribute.
Imports System.ComponentModel

Public Enum Requests
    <Description("GET")>
    [GET]

    <Description("POST")>
    [POST]

    <Description("PUT")>
    [PUT]

    <Description("DELETE")>
    [DELETE]
End Enum
