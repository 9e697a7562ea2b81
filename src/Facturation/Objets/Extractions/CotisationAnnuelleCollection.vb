Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets.Extractions

    ''' <summary>
    ''' Cheptels à facturer pour un type de cotisation ; un cheptel peut y figurer plusieurs fois.
    ''' Les cheptels déjà facturés pour ce type en sont exclus, sauf doublon autorisé.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CotisationAnnuelleCollection
        Inherits BaseDataEntityCollection(Of Cheptel)

        Private Sub New()
        End Sub

        Private Shared Function Load(procedure As String, handler As EventHandler(Of DataProcessingEventArgs), ParamArray parameters As SqlParameter()) As CotisationAnnuelleCollection
            Dim dWorker As Core.Data.NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim coll As New CotisationAnnuelleCollection
            ConnectDataProcessingEvents(coll, dWorker, handler)
            coll.Fill(dWorker.GetDataTable(handler, CommandType.StoredProcedure, procedure, parameters))
            DisconnectDataProcessingEvents(coll, dWorker, handler)
            Return coll
        End Function

        ''' <summary>
        ''' Cheptels producteurs de bovins dans l'année de référence dont le numéro correspond au filtre
        ''' (LIKE), des catégories choisies : hors contrôle (hcp), contrôle laitier (CPL), viande (CPV),
        ''' lait et viande (CPLV).
        ''' </summary>
        Public Shared Function LoadBovin(typCot As TypeCotisation, filtre As String, allowDoublon As Boolean, anneeRef As Annee,
                                         hcp As Boolean, cpl As Boolean, cpv As Boolean, cplv As Boolean,
                                         handler As EventHandler(Of DataProcessingEventArgs)) As CotisationAnnuelleCollection
            Return Load("ede.sp_getcol_COT_EXTRACTION_Bovin", handler,
                        New SqlParameter("@IdTypeCotisation", typCot.IdTypeCotisation), New SqlParameter("@Filtre", filtre),
                        New SqlParameter("@AllowDoublon", allowDoublon), New SqlParameter("@CdAnnee", anneeRef.AnneeNumber),
                        New SqlParameter("@Hcp", hcp), New SqlParameter("@Cpl", cpl), New SqlParameter("@Cpv", cpv), New SqlParameter("@Cplv", cplv))
        End Function

        ''' <summary>Cheptels producteurs d'ovins ou de caprins à la date de recherche du type.</summary>
        Public Shared Function LoadOvinCaprin(typCot As TypeCotisation, filtre As String, allowDoublon As Boolean,
                                              handler As EventHandler(Of DataProcessingEventArgs)) As CotisationAnnuelleCollection
            Return Load("ede.sp_getcol_COT_EXTRACTION_OvinCaprin", handler,
                        New SqlParameter("@IdTypeCotisation", typCot.IdTypeCotisation), New SqlParameter("@Filtre", filtre),
                        New SqlParameter("@AllowDoublon", allowDoublon), New SqlParameter("@DtRech", typCot.DateRechercheActifOC))
        End Function

        ''' <summary>Cheptels ayant des mises en place de volailles dans la campagne.</summary>
        Public Shared Function LoadVolaille(typCot As TypeCotisation, filtre As String, allowDoublon As Boolean,
                                            handler As EventHandler(Of DataProcessingEventArgs)) As CotisationAnnuelleCollection
            Return Load("ede.sp_getcol_COT_EXTRACTION_Volaille", handler,
                        New SqlParameter("@IdTypeCotisation", typCot.IdTypeCotisation), New SqlParameter("@Filtre", filtre),
                        New SqlParameter("@AllowDoublon", allowDoublon), New SqlParameter("@CdAnnee", typCot.Campagne.AnneeNumber))
        End Function

    End Class

End Namespace
