Imports Lordaren.Authentication.Entities

Namespace Apps.GestIpg

    ''' <summary>
    ''' Settings of the running application, registered in the service container: the user logged in.
    ''' </summary>
    Public Class GestIpgRuntimeSettings

        Public Sub New(user As User)
            Me.User = user
        End Sub

        Public ReadOnly Property User As User

    End Class

End Namespace
