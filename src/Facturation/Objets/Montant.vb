Namespace Facturation.Objets

  ''' <summary>Montant hors taxe, TVA et toutes taxes comprises.</summary>
  <Serializable()>
  Public Class Montant

    Public Sub New()
    End Sub

    Public Sub New(ht As Decimal, tva As Decimal)
      Me.HT = ht
      Me.Tva = tva
    End Sub

    Public Property HT As Decimal
    Public Property Tva As Decimal

    Public ReadOnly Property Ttc As Decimal
      Get
        Return HT + Tva
      End Get
    End Property

    ''' <summary>Ajoute un autre montant à celui-ci.</summary>
    Public Sub Add(autre As Montant)
      HT += autre.HT
      Tva += autre.Tva
    End Sub

  End Class

End Namespace
