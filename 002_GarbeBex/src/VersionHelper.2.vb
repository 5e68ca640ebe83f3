Option Explicit On
Imports System.IO
Imports System.Security.Cryptography
Imports ADODB
Imports Microsoft.Graph.Drives.Item.Items.Item.Workbook

Public Class VersionHelper
    ''' <summary>
    ''' Returns the first version it finds: the ClickOnce deployment version, then
    ''' ApplicationVersion from the nearest .vbproj, then the assembly version. The result is never
    ''' Nothing or empty.
    ''' </summary>
    Public Shared Function GetPublishVersion() As String
        ' Click-once version of the app
        Dim cd = GetClickOnceDeployment()
        If cd IsNot Nothing Then
            Dim version As String = cd.CurrentVersion.ToString()
            Return version
        End If
        ' Vsto version from the project file.
        Dim projectVersion As String = GetProjectApplicationVersion()
        If Not String.IsNullOrWhiteSpace(projectVersion) Then
            Return projectVersion
        End If
        Dim executingAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim version2 As System.Version = executingAssembly.GetName().Version
        If version2 IsNot Nothing Then
            Return version2.ToString()
        End If
        ' Unknown version info
        Return "Version information not available"
    End Function

    ''' <summary>
    ''' The ClickOnce deployment, or Nothing when the add-in is not network deployed or ClickOnce
    ''' (System.Deployment) can't be loaded, as under Mono.
    ''' </summary>
    Friend Shared Function GetClickOnceDeployment() As Object
        Try
            Return ReadClickOnceDeployment()
        Catch ex As TypeLoadException
            Return Nothing
        End Try
    End Function

    ' Kept apart so that a missing ClickOnce fails this call only, not the callers' own code.
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function ReadClickOnceDeployment() As Object
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            Return System.Deployment.Application.ApplicationDeployment.CurrentDeployment
        End If
        Return Nothing
    End Function

    Private Shared Function GetProjectApplicationVersion() As String
        Try
            Dim currentDirectory As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)

            ' Walks up from the add-in's base directory to the drive root. A version is found only
            ' when this folder or a parent folder holds a .vbproj.
            While currentDirectory IsNot Nothing

                ' Only the first .vbproj in each folder is read, and the closest folder wins.
                Dim projectFile = currentDirectory.GetFiles("*.vbproj").FirstOrDefault()
                If projectFile IsNot Nothing Then
                    Dim projectDoc = XDocument.Load(projectFile.FullName)
                    ' Matching on the local name ignores the MSBuild XML namespace. The first
                    ' element in document order is used.
                    Dim applicationVersionElement = projectDoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "ApplicationVersion")

                    If applicationVersionElement IsNot Nothing Then
                        Dim versionValue = applicationVersionElement.Value
                        If Not String.IsNullOrWhiteSpace(versionValue) Then
                            Return versionValue.Trim()
                        End If
                    End If
                End If

                currentDirectory = currentDirectory.Parent
            End While
        Catch
            ' Ignore and let caller fall back to other version sources.
        End Try

        ' An empty string means no version was found. IO and XML errors also end here.
        Return String.Empty
    End Function
End Class
