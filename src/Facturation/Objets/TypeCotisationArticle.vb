Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>Article d'un type de cotisation : mode de décompte, tarif et options.</summary>
  <Serializable()>
  Public NotInheritable Class TypeCotisationArticle

    Friend Sub New(dRow As DataRow)
      CodeModeDecompte = dRow("CdModeDecompte").ToString
      Libelle = dRow("LibArticle").ToString
      QuantiteFixe = CDec(dRow("QuantiteFixe"))
      PrixUnitaireHT = CDec(dRow("PrixUnitaireHT"))
      TauxTva = CDec(dRow("TauxTva"))
      Remisable = CBool(dRow("Remisable"))
      Facultatif = CBool(dRow("Facultatif"))
      FacultatifActiveDefaut = CBool(dRow("FacultatifActiveDefaut"))
    End Sub

    ''' <summary>Code du mode de décompte, qui identifie l'article dans la cotisation.</summary>
    Public ReadOnly Property CodeModeDecompte As String
    Public ReadOnly Property Libelle As String
    Public ReadOnly Property QuantiteFixe As Decimal
    Public ReadOnly Property PrixUnitaireHT As Decimal
    ''' <summary>Taux de TVA en %.</summary>
    Public ReadOnly Property TauxTva As Decimal
    ''' <summary>La remise de prélèvement automatique s'applique à l'article.</summary>
    Public ReadOnly Property Remisable As Boolean
    Public ReadOnly Property Facultatif As Boolean
    Public ReadOnly Property FacultatifActiveDefaut As Boolean

  End Class

  ''' <summary>Articles d'un type de cotisation, dans leur ordre.</summary>
  <Serializable()>
  Public NotInheritable Class TypeCotisationArticleCollection
    Inherits List(Of TypeCotisationArticle)

    Friend Shared Function Load(typCot As TypeCotisation) As TypeCotisationArticleCollection
      Dim coll As New TypeCotisationArticleCollection
      For Each dRow As DataRow In NewEdeDataWorker.NewInstance.GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_COT_TYPE_COTISATION_ARTICLE",
          New SqlParameter("@IdTypeCotisation", typCot.IdTypeCotisation)).Rows
        coll.Add(New TypeCotisationArticle(dRow))
      Next
      Return coll
    End Function

  End Class

End Namespace
