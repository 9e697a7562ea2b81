Imports GallaTor.Data
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>Article facturé d'une cotisation : quantité, sélection et remise sur le tarif de l'article du type.</summary>
  <Serializable()>
  Public NotInheritable Class CotisationArticle

    Friend Sub New(tarif As TypeCotisationArticle)
      TarifArticle = tarif
    End Sub

    ''' <summary>L'article du type de cotisation : code, tarif et options.</summary>
    Public ReadOnly Property TarifArticle As TypeCotisationArticle
    Public Property NombreElement As Decimal
    Public Property Selectionne As Boolean
    ''' <summary>Taux de remise en %.</summary>
    Public Property TauxRemise As Decimal

    Public ReadOnly Property CodeModeDecompte As String
      Get
        Return TarifArticle.CodeModeDecompte
      End Get
    End Property

    ''' <summary>Montant de l'article : quantité au prix unitaire, remise déduite, et sa TVA.</summary>
    Public ReadOnly Property CvoTotal As Montant
      Get
        Dim ht As Decimal = Math.Round(NombreElement * TarifArticle.PrixUnitaireHT * (1D - TauxRemise / 100D), 2)
        Return New Montant(ht, Math.Round(ht * TarifArticle.TauxTva / 100D, 2))
      End Get
    End Property

    ''' <summary>Enregistre l'article de la cotisation (insertion ou mise à jour).</summary>
    Friend Function SaveToDatabase(cotis As Cotisation, worker As DBWorker) As Boolean
      Return worker.ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_COT_COTISATION_ARTICLE",
          New SqlParameter("@IdCotisation", cotis.DatabasePrimaryKeyValue),
          New SqlParameter("@CdModeDecompte", CodeModeDecompte),
          New SqlParameter("@NombreElement", NombreElement),
          New SqlParameter("@Selectionne", Selectionne),
          New SqlParameter("@TauxRemise", TauxRemise)).Success
    End Function

  End Class

  ''' <summary>Articles d'une cotisation.</summary>
  <Serializable()>
  Public NotInheritable Class CotisationArticleCollection
    Inherits List(Of CotisationArticle)

    ''' <summary>Les articles enregistrés d'une cotisation, sur le tarif des articles de son type.</summary>
    Friend Shared Function Load(cotis As Cotisation) As CotisationArticleCollection
      Dim coll As New CotisationArticleCollection
      Dim dt As DataTable = NewEdeDataWorker.NewInstance.GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_COT_COTISATION_ARTICLE",
          New SqlParameter("@IdCotisation", cotis.DatabasePrimaryKeyValue))
      For Each dRow As DataRow In dt.Rows
        Dim tarif As TypeCotisationArticle = cotis.TypeCotisation.Articles.FirstOrDefault(Function(t) t.CodeModeDecompte = dRow("CdModeDecompte").ToString)
        If tarif Is Nothing Then Continue For
        coll.Add(New CotisationArticle(tarif) With {
          .NombreElement = CDec(dRow("NombreElement")),
          .Selectionne = CBool(dRow("Selectionne")),
          .TauxRemise = CDec(dRow("TauxRemise"))})
      Next
      Return coll
    End Function

  End Class

End Namespace
