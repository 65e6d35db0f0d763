' Defines the HTTP methods as an enum, each member carrying its verb text in a Description
' attribute.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Imports System.ComponentModel

Public Enum Requests
            <Description("GET")> [GET]
            <Description("POST")> POST
            <Description("PUT")> PUT
            <Description("DELETE")> DELETE
        End Enum
