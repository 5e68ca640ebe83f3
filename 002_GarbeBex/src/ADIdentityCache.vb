''' <summary>
''' Maps each UPN to one identity using case-sensitive keys. The first identity added for a UPN is
''' kept and later adds are ignored. Unknown UPNs return Nothing.
''' </summary>
Public Class ADIdentityCache
    Private _dict As New Dictionary(Of String, ADIdentity)

    Public Function Contains(upn As String) As Boolean
        Return _dict.ContainsKey(upn)
    End Function

    Public Function GetADI(upn As String) As ADIdentity
        If _dict.ContainsKey(upn) Then Return _dict(upn)
        Return Nothing
    End Function

    Public Sub Add(identity As ADIdentity)
        If Not _dict.ContainsKey(identity.UPN) Then
            _dict(identity.UPN) = identity
        End If
    End Sub
End Class
