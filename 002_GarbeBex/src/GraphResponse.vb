' Carries a PATCH reply: status code, response ETag, raw body.
Imports System.Net

Public Class GraphResponse

    Public StatusCode As HttpStatusCode
    Public ETag As String
    Public RawBody As String

End Class
