' Holds an integer status code, body text and header dictionary.
Option Strict On
Option Explicit On
Option Infer On

Public Class HttpResponse
    Property StatusCode As Integer
    Property Body As String
    Property Headers As Dictionary(Of String, String)
End Class
