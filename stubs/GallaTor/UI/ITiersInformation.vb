' Stand-in for the GallaTor framework (GallaTor.UI.Core), outside code that no registry serves,
' written from its callers in src/ (Effectif, EditHistoElevage).

Namespace GallaTor.UI.Core

    ''' <summary>What a screen shows of the third party an object belongs to.</summary>
    Public Interface ITiersInformation
        ReadOnly Property DenominationTiers As String
        ReadOnly Property DenominationCourteTiers As String
        ReadOnly Property CommuneTiers As String
        ReadOnly Property IdentifiantTiers As String
    End Interface

End Namespace
