Namespace Elevage.Objets.References

    ''' <summary>
    ''' Part of a herd lot: the headcount of one herd-count category.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CompositionEffectifLot

        Public Sub New(categorie As CategorieEffectif, effectif As Integer)
            Me.Categorie = categorie
            Me.Effectif = effectif
        End Sub

        Public ReadOnly Property Categorie As CategorieEffectif

        Public ReadOnly Property Effectif As Integer

    End Class

End Namespace
