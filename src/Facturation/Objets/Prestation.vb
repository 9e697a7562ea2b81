Namespace Facturation.Objets

  ''' <summary>Prestation facturée par un type de cotisation.</summary>
  <Serializable()>
  Public NotInheritable Class Prestation

    Friend Sub New(dRow As DataRow)
      IdPrestation = CInt(dRow("IdPrestation"))
      Libelle = dRow("LibPrestation").ToString
      TauxRemisePrelAuto = CDec(dRow("TauxRemisePrelAuto"))
    End Sub

    Public ReadOnly Property IdPrestation As Integer
    Public ReadOnly Property Libelle As String
    ''' <summary>Taux de remise (en %) accordé aux articles remisables payés par prélèvement automatique.</summary>
    Public ReadOnly Property TauxRemisePrelAuto As Decimal

  End Class

End Namespace
