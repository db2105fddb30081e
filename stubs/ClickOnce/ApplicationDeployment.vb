' Stand-in for ClickOnce deployment, which Mono lacks (its System.Deployment has no
' ApplicationDeployment). The program here is never network deployed.
Namespace Global.System.Deployment.Application

    Public NotInheritable Class ApplicationDeployment

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
