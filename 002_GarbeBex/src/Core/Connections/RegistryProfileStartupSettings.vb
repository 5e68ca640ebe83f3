' Keeps two startup preferences as values under a key in HKEY_CURRENT_USER and opens the key on
' every get and set. CreateSubKey makes the key if it is missing, so a first read returns the
' defaults: an empty string and False.
Imports Microsoft.Win32

Namespace Core.Connections
Public Class RegistryProfileStartupSettings
    Implements IProfileStartupSettings

    Private ReadOnly _registryKeyPath As String

    Public Sub New(registryKeyPath As String)
        _registryKeyPath = registryKeyPath
    End Sub

    Public Property LastProfileId As String Implements IProfileStartupSettings.LastProfileId
        Get
            Using key = Registry.CurrentUser.CreateSubKey(_registryKeyPath)
                Return CStr(key.GetValue("LastProfileId", String.Empty))
            End Using
        End Get
        Set(value As String)
            Using key = Registry.CurrentUser.CreateSubKey(_registryKeyPath)
                ' Nothing is stored as an empty string, so the getter cannot tell a cleared value
                ' from one never set.
                key.SetValue("LastProfileId", If(value, String.Empty))
            End Using
        End Set
    End Property

    Public Property AlwaysPromptForProfile As Boolean Implements IProfileStartupSettings.AlwaysPromptForProfile
        Get
            Using key = Registry.CurrentUser.CreateSubKey(_registryKeyPath)
                Return CBool(key.GetValue("AlwaysPromptForProfile", False))
            End Using
        End Get
        Set(value As Boolean)
            Using key = Registry.CurrentUser.CreateSubKey(_registryKeyPath)
                ' A Boolean passed to SetValue is stored as the text "True" or "False", which
                ' CBool turns back into a Boolean in the getter.
                key.SetValue("AlwaysPromptForProfile", value)
            End Using
        End Set
    End Property
End Class
End Namespace
