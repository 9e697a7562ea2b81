Imports System.Runtime.Serialization
Imports Lordaren.Elevage.Objets

Namespace Facturation.Objets

  ''' <summary>Cotisations enregistrées ensemble.</summary>
  <Serializable()>
  Public NotInheritable Class CotisationCollection
    Inherits NewBaseEdeUpdatableDataEntityCollection(Of Cotisation)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor: the base collection restores its own state from the
    ''' SerializationInfo. Both constructors are private, so code outside the class obtains new
    ''' instances only through NewInstance.
    ''' </summary>
    Private Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    Public Shared Function NewInstance() As CotisationCollection
      Return New CotisationCollection
    End Function

  End Class

End Namespace
