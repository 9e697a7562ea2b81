Namespace Authentication.Entities

    ''' <summary>
    ''' A user of the application.
    ''' </summary>
    Public Class User

        Public Sub New(login As String)
            Me.Login = login
        End Sub

        Public ReadOnly Property Login As String

    End Class

End Namespace
