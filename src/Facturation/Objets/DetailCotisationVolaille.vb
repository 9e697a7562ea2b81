Namespace Facturation.Objets

  ''' <summary>Volailles mises en place d'une famille, pour la CVO volaille d'une cotisation.</summary>
  <Serializable()>
  Public NotInheritable Class DetailCotisationVolaille

    Public Sub New(famille As String, quantite As Integer)
      Me.Famille = famille
      Me.Quantite = quantite
    End Sub

    Public ReadOnly Property Famille As String
    ''' <summary>Nombre de volailles mises en place.</summary>
    Public ReadOnly Property Quantite As Integer

  End Class

  ''' <summary>Détail des volailles d'une cotisation par famille.</summary>
  <Serializable()>
  Public NotInheritable Class DetailCotisationVolailleCollection
    Inherits List(Of DetailCotisationVolaille)

    ''' <summary>Volailles couvertes par la caisse de coup dur.</summary>
    Public Property QuantiteCaisseCoupDur As Integer

  End Class

End Namespace
