Imports Lordaren.InterServices.Objets

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' The project's ITiersLoader: every kind of tiers here is a herd, loaded under the "FR"
    ''' country with the kind of the identifier asked.
    ''' </summary>
    Public Class TiersLoader
        Implements ITiersLoader

        Public Function LoadTiers(id As IdentifiantTiers) As Tiers Implements ITiersLoader.LoadTiers
            Return Cheptel.Load(New IdentifiantCheptel(id))
        End Function

    End Class

End Namespace
