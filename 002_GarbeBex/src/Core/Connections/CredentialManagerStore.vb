' Stores and reads string secrets as generic credentials in the Windows Credential Manager by
' calling advapi32. Writing encodes the secret as UTF-16 into unmanaged memory, points a
' NativeCredential at it, calls CredWriteW and frees the buffer afterwards. Reading calls
' CredReadW, copies the blob out of the returned structure, decodes it and releases the native
' buffer with CredFree. A blank target or a missing advapi32 gives False or Nothing instead of an
' exception.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text

Namespace Core.Connections
Public NotInheritable Class CredentialManagerStore
    ''' <summary>
    ''' The private constructor leaves the class usable only through its shared methods.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Const CRED_TYPE_GENERIC As Integer = 1
    ''' <summary>
    ''' With this persistence the credential outlasts the logon session on this computer.
    ''' </summary>
    Private Const CRED_PERSIST_LOCAL_MACHINE As Integer = 2

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure NativeCredential
        Public Flags As UInteger
        Public Type As UInteger
        Public TargetName As String
        Public Comment As String
        Public LastWritten As System.Runtime.InteropServices.ComTypes.FILETIME
        Public CredentialBlobSize As Integer
        Public CredentialBlob As IntPtr
        Public Persist As UInteger
        Public AttributeCount As Integer
        Public Attributes As IntPtr
        Public TargetAlias As String
        Public UserName As String
    End Structure

    <DllImport("advapi32.dll", EntryPoint:="CredWriteW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CredWrite(<[In]> ByRef userCredential As NativeCredential, ByVal flags As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="CredReadW", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CredRead(ByVal target As String, ByVal type As Integer, ByVal reservedFlag As Integer, ByRef credentialPtr As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Sub CredFree(ByVal buffer As IntPtr)
    End Sub

    Public Shared Function WriteSecret(ByVal targetName As String, ByVal userName As String, ByVal secret As String) As Boolean
        If String.IsNullOrWhiteSpace(targetName) Then Return False
        ' A Nothing secret is stored as a zero-length blob, which ReadSecret returns as
        ' String.Empty.
        If secret Is Nothing Then secret = String.Empty

        ' Two bytes per character, so "abc" becomes a 6-byte blob; ReadSecret decodes with the
        ' same encoding.
        Dim secretBytes = Encoding.Unicode.GetBytes(secret)
        Dim blobPtr As IntPtr = IntPtr.Zero

        Try
            blobPtr = Marshal.AllocHGlobal(secretBytes.Length)
            Marshal.Copy(secretBytes, 0, blobPtr, secretBytes.Length)

            Dim cred As New NativeCredential()
            cred.Type = CUInt(CRED_TYPE_GENERIC)
            cred.TargetName = targetName
            cred.CredentialBlobSize = secretBytes.Length
            cred.CredentialBlob = blobPtr
            cred.Persist = CUInt(CRED_PERSIST_LOCAL_MACHINE)
            cred.UserName = userName

            ' Failures inside CredWrite only show up as False; the Win32 error code is not passed
            ' on.
            Return CredWrite(cred, 0)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Without the Windows credential store (advapi32): nothing is written.
            Return False
        Finally
            ' The buffer is released on every path, once CredWrite has returned.
            If blobPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(blobPtr)
        End Try
    End Function

    Public Shared Function ReadSecret(ByVal targetName As String) As String
        If String.IsNullOrWhiteSpace(targetName) Then Return Nothing
        Dim credentialPtr As IntPtr = IntPtr.Zero

        Try
            ' A failed read or a null pointer gives Nothing, which callers can tell apart from a
            ' stored empty secret.
            If Not CredRead(targetName, CRED_TYPE_GENERIC, 0, credentialPtr) OrElse credentialPtr = IntPtr.Zero Then
                Return Nothing
            End If

            Dim native = CType(Marshal.PtrToStructure(credentialPtr, GetType(NativeCredential)), NativeCredential)
            If native.CredentialBlob = IntPtr.Zero OrElse native.CredentialBlobSize <= 0 Then
                Return String.Empty
            End If

            Dim data(native.CredentialBlobSize - 1) As Byte
            Marshal.Copy(native.CredentialBlob, data, 0, native.CredentialBlobSize)
            ' Trailing NUL characters are removed, so a blob written with a terminator reads back
            ' the same as one written without it.
            Return Encoding.Unicode.GetString(data).TrimEnd(ControlChars.NullChar)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Without the Windows credential store (advapi32): answered as a missing credential.
            Return Nothing
        Finally
            ' The buffer came from CredRead, so it goes back through CredFree rather than a
            ' Marshal free call.
            If credentialPtr <> IntPtr.Zero Then CredFree(credentialPtr)
        End Try
    End Function
End Class
End Namespace
