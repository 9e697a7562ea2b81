Namespace Octagri.Process

    ''' <summary>Outcome of the check of a tiers against Octagri.</summary>
    Public Enum TiersOctagriCheckResultType
        Ok = 0
        EntrepriseAbsente = 1
        EntrepriseInconnue = 2
        DonneesDifferentes = 3
    End Enum

    ''' <summary>
    ''' Result of the check of a tiers against Octagri and the message shown to the user.
    ''' </summary>
    Public NotInheritable Class TiersOctagriCheckResult

        Public Sub New(result As TiersOctagriCheckResultType, userMessage As String)
            Me.Result = result
            Me.UserMessage = userMessage
        End Sub

        Public ReadOnly Property Result As TiersOctagriCheckResultType
        Public ReadOnly Property UserMessage As String

    End Class

End Namespace
