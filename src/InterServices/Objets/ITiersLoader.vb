Namespace InterServices.Objets

    ''' <summary>
    ''' Loads a third party from its identifier; registered in the service container that the
    ''' caller builds (BaseEntity.Services).
    ''' </summary>
    Public Interface ITiersLoader

        ''' <summary>The tiers, or Nothing when none has this identifier.</summary>
        Function LoadTiers(id As IdentifiantTiers) As Tiers

    End Interface

End Namespace
