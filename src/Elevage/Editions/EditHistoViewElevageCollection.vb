' Builds flattened views of edition history for breeding records, one view per history and
' follow-up rank. The views are loaded either through EditHistoElevageCollection or directly
' through stored procedures of the ede schema. The history-based loaders drop histories without a
' model and expand each remaining history into its follow-up views. They then copy the result into
' a new collection sorted by edition date, newest first. The stored-procedure loaders create an
' empty collection, connect the caller's progress handler between it and the worker, fill it from
' the returned table and disconnect afterwards. Instances are created only through the shared
' NewInstance factories.
Option Explicit On
Option Infer Off
Option Strict On

Imports Lordaren.Core.Data
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.InterServices
Imports Lordaren.InterServices.Objets
Imports GallaTor.Core.Diagnostics
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports System.Runtime.Serialization
Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Editions

    ''' <summary>
    ''' Collection de lignes d'export de la table V_EDI_HISTO.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoViewElevageCollection

        Inherits BaseUpdatableDataEntityCollection(Of EditHistoViewElevage)

#Region " IBaseEntityCollection Members "

        ''' <summary>
        ''' Updates go through the same kind of worker as the stored-procedure loaders below,
        ''' obtained by calling NewEdeDataWorker.NewInstance on each read.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region

#Region " Constructeurs "

        ''' <summary>
        ''' Private so that callers must go through the NewInstance factories.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Used by the runtime when deserializing; all state is restored by the base class.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.New(info, context)
        End Sub

#End Region

#Region " Sérialisation "

        ''' <summary>
        ''' Adds nothing of its own; the base class writes all serialized state.
        ''' </summary>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Constructeurs d'objets "

        Public Overloads Shared Function NewInstance() As EditHistoViewElevageCollection

            Return New EditHistoViewElevageCollection
        End Function


        ''' <summary>
        ''' Copies the given views as they come, in enumeration order; the sorted loaders rely on
        ''' this to keep the order produced by their Order By.
        ''' </summary>
        Public Overloads Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoViewElevage)) As EditHistoViewElevageCollection

            Dim ehvc As EditHistoViewElevageCollection = NewInstance()
            ehvc.InitializeCollection(queryResult)
            Return ehvc
        End Function

        ''' <summary>
        ''' Expands each history into one view per entry of Suivis, keyed by that entry's Rang. For
        ''' example, two histories with 2 and 3 follow-ups give 5 views, and a history with no
        ''' follow-ups contributes none.
        ''' </summary>
        Public Overloads Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoElevage)) As EditHistoViewElevageCollection

            ArgumentNullException.ThrowIfNull(queryResult, NameOf(queryResult))

            Dim ehvc As EditHistoViewElevageCollection = NewInstance()
            For Each ehe As EditHistoElevage In queryResult
                For Each ses As EditHistoSuiviElevage In ehe.Suivis
                    ehvc.Add(New EditHistoViewElevage(ehe, ses.Rang))
                Next ses
            Next ehe
            Return ehvc
        End Function

        ''' <summary>
        ''' Unlike the overload above, each view gets its position in Suivis (0, 1, 2…) as rank, not
        ''' the stored Rang. CByte raises OverflowException once the list holds more than 256
        ''' entries.
        ''' </summary>
        Public Overloads Shared Function NewInstance(ByVal editHisto As EditHistoElevage) As EditHistoViewElevageCollection

            ArgumentNullException.ThrowIfNull(editHisto, NameOf(editHisto))

            Dim ehvc As EditHistoViewElevageCollection = NewInstance()
            For i As Integer = 0 To editHisto.Suivis.Count - 1
                ehvc.Add(New EditHistoViewElevage(editHisto, CByte(i)))
            Next
            Return ehvc
        End Function

#End Region

#Region " Chargeurs de base "

        ''' <summary>
        ''' ti must not be Nothing; Load_Tiers throws ArgumentNullException otherwise.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal ti As Tiers) As EditHistoViewElevageCollection

            Return Load_Tiers(ti, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal ti As Tiers, _
          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            Return Load_Tiers(ti, handler)
        End Function

        Public Overloads Shared Function Load(ByVal ti As Tiers, ByVal orga As Organisme) As EditHistoViewElevageCollection

            Return Load_Tiers(ti, orga, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal ti As Tiers, ByVal orga As Organisme, _
          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            Return Load_Tiers(ti, orga, handler)
        End Function

        ''' <summary>
        ''' A Nothing link returns Nothing without touching the database.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal extLink As EditLinkedObjectElevage) As EditHistoViewElevageCollection

            Return If(extLink Is Nothing, Nothing, Load_ExtLink(extLink, Nothing))
        End Function

        Public Overloads Shared Function Load(ByVal extLink As EditLinkedObjectElevage, _
          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            Return If(extLink Is Nothing, Nothing, Load_ExtLink(extLink, handler))
        End Function

        ''' <summary>
        ''' an is required because its two-digit notation becomes the CdAnnee parameter; dept
        ''' narrows the result after the query rather than inside it.
        ''' </summary>
        Public Overloads Shared Function LoadAttenteReponse(ByVal dtLimite As Date, ByVal idEdition As Integer, ByVal an As Annee, ByVal dept As Departement) As EditHistoViewElevageCollection

            If an Is Nothing Then Throw New NullReferenceException(NameOf(an))
            Return Load_AttenteReponse(dtLimite, idEdition, an, dept, Nothing)
        End Function

        Public Overloads Shared Function LoadAttenteReponse(ByVal dtLimite As Date, ByVal idEdition As Integer, ByVal an As Annee, ByVal dept As Departement, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            If an Is Nothing Then Throw New NullReferenceException(NameOf(an))
            Return Load_AttenteReponse(dtLimite, idEdition, an, dept, handler)
        End Function

#End Region

#Region " Chargeurs avancés "

        Public Overloads Shared Function Load(ByVal idModele As IdPublipostage, ByVal modeEdit As ModeEdition) As EditHistoViewElevageCollection

            Return Load_ModeleMode(idModele, modeEdit, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal idModele As IdPublipostage, ByVal modeEdit As ModeEdition, _
          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            Return Load_ModeleMode(idModele, modeEdit, handler)
        End Function

        ''' <summary>
        ''' Histories whose Modele is Nothing are discarded before expansion. The views are then
        ''' re-sorted by DateHeureEdition descending, because expansion keeps history order.
        ''' </summary>
        Private Overloads Shared Function Load_Tiers(ByVal ti As Tiers, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            ArgumentNullException.ThrowIfNull(ti, NameOf(ti))
            Dim ehec As EditHistoElevageCollection = EditHistoElevageCollection.Load(ti, handler)
            Dim ehvc As EditHistoViewElevageCollection = EditHistoViewElevageCollection.NewInstance((From ed As EditHistoElevage In ehec Where ed.Modele IsNot Nothing))
            Return EditHistoViewElevageCollection.NewInstance((From v As EditHistoViewElevage In ehvc Order By v.DateHeureEdition Descending))
        End Function

        ''' <summary>
        ''' Same model filtering and date sorting as the other Load_Tiers; ti and orga are passed
        ''' straight to EditHistoElevageCollection.Load.
        ''' </summary>
        Private Overloads Shared Function Load_Tiers(ByVal ti As Tiers, ByVal orga As Organisme, _
           ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            Dim ehec As EditHistoElevageCollection = EditHistoElevageCollection.Load(ti, orga, handler)
            Dim ehvc As EditHistoViewElevageCollection = EditHistoViewElevageCollection.NewInstance((From ed As EditHistoElevage In ehec Where ed.Modele IsNot Nothing))
            Return EditHistoViewElevageCollection.NewInstance((From v As EditHistoViewElevage In ehvc Order By v.DateHeureEdition Descending))
        End Function

        Private Overloads Shared Function Load_ExtLink(ByVal extLink As EditLinkedObjectElevage,
           ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            ' Ids of zero or below count as no link and give Nothing instead of an empty
            ' collection.
            If extLink.Id <= 0 Then Return Nothing

            Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim newEHVC As EditHistoViewElevageCollection = EditHistoViewElevageCollection.NewInstance
            ' Events are connected before the query so the handler receives progress raised while
            ' the table is read, and they are disconnected once filling is done.
            ConnectDataProcessingEvents(newEHVC, worker, handler)
            Dim dtResult As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, _
                "ede.sp_getcol_V_EDI_HISTO_ExtLink", _
                New SqlParameter("@ExtLinkID", extLink.Id), _
                New SqlParameter("@ExtLinkType", extLink.TypeObjet))
            ' A Nothing table from the worker yields a Nothing result rather than an empty
            ' collection.
            If dtResult Is Nothing Then
                newEHVC = Nothing
            Else
                newEHVC.Fill(True, False, dtResult)
            End If
            DisconnectDataProcessingEvents(newEHVC, worker, handler)
            Return newEHVC
        End Function

        Private Overloads Shared Function Load_AttenteReponse(ByVal dtLimite As Date, ByVal idEdition As Integer, ByVal an As Annee, ByVal dept As Departement, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            ' Parameters are typed explicitly; CdAnnee is a two-character Char, matching
            ' Notation2Chiffres.
            Dim dtLimiteParam As New SqlParameter("DtLimite", SqlDbType.DateTime)
            Dim idEditParam As New SqlParameter("idEdit", SqlDbType.Int)
            Dim anneeParam As New SqlParameter("CdAnnee", SqlDbType.Char, 2)
            dtLimiteParam.Value = dtLimite
            idEditParam.Value = idEdition
            anneeParam.Value = an.Notation2Chiffres
            Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim newEHVC As EditHistoViewElevageCollection = EditHistoViewElevageCollection.NewInstance
            ConnectDataProcessingEvents(newEHVC, worker, handler)
            Dim dtResult As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, _
                "ede.sp_cherche_edit_non_reponse", _
                dtLimiteParam, idEditParam, anneeParam)
            ' Each returned row carries only an IdEditHisto and a Rang, so the full history is
            ' reloaded per row and turned into a single view.
            If dtResult IsNot Nothing Then
                Dim row As DataRow
                Dim i As Integer = 0
                ' One Guid is drawn per call and passed to every Fill, so all views added by this
                ' load share it.
                Dim guidLot As Guid = Guid.NewGuid
                For Each row In dtResult.Rows
                    ' Rows whose history cannot be loaded add nothing but still advance i.
                    Dim ehe As EditHistoElevage = EditHistoElevage.Load(CType(row("IdEditHisto"), Integer))
                    If ehe IsNot Nothing Then
                        Dim ehv As New EditHistoViewElevage(ehe, CType(row("Rang"), Byte))
                        ' BasRhin keeps only tiers whose identifier starts with "67", and HautRhin
                        ' only those starting with "68"; any other value keeps every row. For
                        ' example, tiers "68123" is kept for HautRhin and dropped for BasRhin.
                        If dept = Departement.BasRhin Then
                            If ehv.IdentifiantTiers.StartsWith("67") Then
                                newEHVC.Fill(False, ehv, i, dtResult.Rows.Count, guidLot)
                            Else
                                ' Continue For jumps past i += 1, so filtered-out rows do not
                                ' advance the position passed to Fill.
                                Continue For
                            End If
                        ElseIf dept = Departement.HautRhin Then
                            If ehv.IdentifiantTiers.StartsWith("68") Then
                                newEHVC.Fill(False, ehv, i, dtResult.Rows.Count, guidLot)
                            Else
                                Continue For
                            End If
                        Else
                            newEHVC.Fill(False, ehv, i, dtResult.Rows.Count, guidLot)
                        End If
                    End If
                    i += 1
                Next row
            End If
            ' Disconnection also happens when the table is Nothing; in that case the empty
            ' collection is returned, not Nothing.
            DisconnectDataProcessingEvents(newEHVC, worker, handler)
            Return newEHVC
        End Function

        ''' <summary>
        ''' Applies the same model filter and descending date sort as Load_Tiers, over histories
        ''' selected by model and edition mode.
        ''' </summary>
        Private Overloads Shared Function Load_ModeleMode(ByVal idModele As IdPublipostage, ByVal modeEdit As ModeEdition, _
          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewElevageCollection

            Dim ehec As EditHistoElevageCollection = EditHistoElevageCollection.Load(idModele, modeEdit, handler)
            Dim ehvc As EditHistoViewElevageCollection = EditHistoViewElevageCollection.NewInstance((From ed As EditHistoElevage In ehec Where ed.Modele IsNot Nothing))
            Return EditHistoViewElevageCollection.NewInstance((From v As EditHistoViewElevage In ehvc Order By v.DateHeureEdition Descending))
        End Function

#End Region

    End Class

End Namespace
