' Returns the running app's version as text: the ClickOnce deployment version when
' network-deployed, otherwise the version of the assembly containing this code, or a fixed message
' if neither is available.
Imports System.Deployment.Application
Imports System.Reflection

Public Class VersionHelper
    Public Shared Function GetPublishVersion() As String
        ' The check comes first because CurrentDeployment throws when the app is not
        ' network-deployed.
        If ApplicationDeployment.IsNetworkDeployed Then
            Dim appDeploy As ApplicationDeployment = ApplicationDeployment.CurrentDeployment
            Dim version As String = appDeploy.CurrentVersion.ToString()
            Return version

        Else
            Dim version As Version = Assembly.GetExecutingAssembly().GetName().Version
            If version IsNot Nothing Then
                Return version.ToString()
            Else
                Return "Version information not available"
            End If

        End If
    End Function
End Class
