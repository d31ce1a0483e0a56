' Plain stand-in for ClickOnce (System.Deployment.Application.ApplicationDeployment), which Mono does
' not have. Written from its callers: BrabeTro reaches it as My.Application.Deployment (CheckForUpdate in
' frmMain.LoadAndUpdateCheck.vb, Update in frmMain.ShellAndUpdate.vb). A program on these machines is never
' installed by ClickOnce, so, as for any such install, CurrentDeployment throws and the update check takes its
' HTTP route.
Namespace System.Deployment.Application

    Public Class ApplicationDeployment

        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidDeploymentException("Application is not installed by ClickOnce.")
            End Get
        End Property

        ' Never reached: there is no deployment to ask.
        Public Function CheckForUpdate() As Boolean
            Return False
        End Function

        Public Function Update() As Boolean
            Return False
        End Function
    End Class

    Public Class InvalidDeploymentException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
