Imports System.Runtime.Serialization

Imports Microsoft.Data.SqlClient

Imports GallaTor.Objets.Core

Imports Lordaren.Core.Data
Imports Lordaren.Core.Extensions
Imports Lordaren.Elevage.Data

Namespace Elevage.Objets.References

    ''' <summary>
    ''' Collection de référence des documents d'équarissage.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EquarissageDocumentCollection
        Inherits NewBaseEdeUpdatableDataEntityCollection(Of EquarissageDocument)

#Region " CONSTRUCTEURS "

        ''' <summary>
        ''' The constructor is private, so apart from deserialization, NewInstance and the Load
        ''' overloads are the only ways to obtain a collection.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " SERIALIZATION "

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)

            MyBase.GetObjectData(info, context)

        End Sub

#End Region

#Region " NEWINSTANCE "

        ''' <summary>
        ''' Crée une nouvelle instance vide de la collection.
        ''' </summary>
        Public Shared Function NewInstance() As EquarissageDocumentCollection
            Return New EquarissageDocumentCollection()
        End Function

        ''' <summary>
        ''' Crée une nouvelle instance de la collection à partir du résultat de la requête en paramètre.
        ''' </summary>
        ''' <param name="queryResult">Résultat de requête de sélection.</param>
        ''' <returns>Une nouvelle instance de la collection peuplée à partir du résultat de la requête en paramètre.</returns>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EquarissageDocument)) As EquarissageDocumentCollection
            Dim _newInstance As EquarissageDocumentCollection = NewInstance()
            _newInstance.InitializeCollection(queryResult)
            Return _newInstance
        End Function

#End Region

#Region " LOAD "


        ''' <summary>Charge une instance de la collection des documents d'équarissage, non filtrée.</summary>
        Public Shared Function Load() As EquarissageDocumentCollection
            ' No establishment and no handler: every document, without load events.
            Return InternalLoad(Nothing)
        End Function

        ''' <summary>Charge une instance de la collection des documents d'équarissage, non filtrée, avec gestion des événements de chargement.</summary>
        ''' <param name="handler"><seealso cref="EventHandler(Of DataProcessingEventArgs)"/>.</param>
        Public Shared Function Load(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EquarissageDocumentCollection
            Return InternalLoad(handler)
        End Function

        ''' <summary>Charge une instance de la collection des documents d'équarissage non filtrée.</summary>
        ''' <param name="etab">L'établissement concerné.</param>
        Public Shared Function Load(ByVal etab As EquarissageEtablissement) As EquarissageDocumentCollection
            Return InternalLoad(etab, Nothing)
        End Function

        ''' <summary>Charge une instance de la collection des documents d'équarissage non filtrée, avec gestion des événements de chargement.</summary>
        ''' <param name="etab">L'établissement concerné.</param>
        ''' <param name="handler"><seealso cref="EventHandler(Of DataProcessingEventArgs)"/>.</param>
        Public Shared Function Load(ByVal etab As EquarissageEtablissement, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EquarissageDocumentCollection
            Return InternalLoad(etab, handler)
        End Function


        ''' <summary>Charge une instance de la collection des documents d'équarissage d'un établissement en vigueur à une date, non filtrée.</summary>
        ''' <param name="etab">L'établissement concerné.</param>
        Public Shared Function Load(ByVal etab As EquarissageEtablissement, ByVal dtActif As Date) As EquarissageDocumentCollection
            Return InternalLoad(etab, dtActif, Nothing)
        End Function

        ''' <summary>Charge une instance de la collection des documents d'équarissage d'un établissement en vigueur à une date, non filtrée, avec gestion des événements de chargement.</summary>
        ''' <param name="etab">L'établissement concerné.</param>
        ''' <param name="dtActif">Date d'activité des documents à renvoyer.</param>
        ''' <param name="handler"><seealso cref="EventHandler(Of DataProcessingEventArgs)"/>.</param>
        Public Shared Function Load(ByVal etab As EquarissageEtablissement, ByVal dtActif As Date, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EquarissageDocumentCollection
            Return InternalLoad(etab, dtActif, handler)
        End Function


        ''' <summary>Charge une instance de la collection des documents.</summary>
        ''' <param name="handler"><seealso cref="EventHandler(Of DataProcessingEventArgs)"/>.</param>
        Private Shared Function InternalLoad(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EquarissageDocumentCollection

            Dim dw As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim newcollection As EquarissageDocumentCollection = NewInstance()
            ' The handler may be Nothing, as the parameterless Load passes; it goes both to the
            ' event wiring and to GetDataTable.
            ConnectDataProcessingEvents(newcollection, dw, handler)

            Dim dt As DataTable = dw.GetDataTable(
                                    handler,
                                    CommandType.StoredProcedure,
                                    "ref.sp_getcol_EQUA_DOCUMENT_All")

            ' A null table yields Nothing, not an empty collection; callers of every Load overload
            ' must handle Nothing.
            If (dt Is Nothing) Then
                newcollection = Nothing
            Else
                newcollection.Fill(True, dt)
            End If

            ' Disconnection uses the same handler as connection and receives Nothing for the
            ' collection when the table was null.
            DisconnectDataProcessingEvents(newcollection, dw, handler)

            Return newcollection

        End Function


        ''' <summary>Charge une instance de la collection des documents d'un établissement.</summary>
        ''' <param name="etab">L'établissement concerné.</param>
        ''' <param name="handler"><seealso cref="EventHandler(Of DataProcessingEventArgs)"/>.</param>
        Private Shared Function InternalLoad(ByVal etab As EquarissageEtablissement, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EquarissageDocumentCollection
            ' Only the establishment's identifier is sent to the procedure.
            If (etab Is Nothing) Then Throw New ArgumentNullException("etab")

            Dim dw As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim newcollection As EquarissageDocumentCollection = NewInstance()
            ConnectDataProcessingEvents(newcollection, dw, handler)

            Dim dt As DataTable = dw.GetDataTable(
                handler,
                CommandType.StoredProcedure,
                "ref.sp_getcol_EQUA_DOCUMENT_Etab",
                New SqlParameter("@CdEtabEquarissage", etab.IdEtablissementEquarissage))

            ' Same rule as the unfiltered load: a null table returns Nothing.
            If (dt Is Nothing) Then
                newcollection = Nothing
            Else
                newcollection.Fill(True, dt)
            End If

            DisconnectDataProcessingEvents(newcollection, dw, handler)

            Return newcollection

        End Function


        ''' <summary>Charge une instance de la collection des documents d'un établissement en vigueur à une date.</summary>
        ''' <param name="etab">L'établissement concerné.</param>
        ''' <param name="dtActif">Date d'activité des documents à renvoyer.</param>
        ''' <param name="handler"><seealso cref="EventHandler(Of DataProcessingEventArgs)"/>.</param>
        Private Shared Function InternalLoad(ByVal etab As EquarissageEtablissement, ByVal dtActif As Date, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EquarissageDocumentCollection
            ' Date.MinValue is treated as a missing date and refused before the establishment is
            ' checked, so a call missing both reports dtActif.
            If (dtActif = [Date].MinValue) Then Throw New ArgumentNullException("dtActif")
            If (etab Is Nothing) Then Throw New ArgumentNullException("etab")

            Dim dw As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim newcollection As EquarissageDocumentCollection = NewInstance()
            ConnectDataProcessingEvents(newcollection, dw, handler)

            ' Filtering by date is left entirely to the stored procedure; the returned rows are
            ' not checked against dtActif here.
            Dim dt As DataTable = dw.GetDataTable(
                                    handler,
                                    CommandType.StoredProcedure,
                                    "ref.sp_getcol_EQUA_DOCUMENT_EtabDtActif",
                                    New SqlParameter("@CdEtabEquarissage", etab.IdEtablissementEquarissage),
                                    New SqlParameter("@DtActif", dtActif))

            ' Same rule: a null table returns Nothing rather than an empty collection.
            If (dt Is Nothing) Then
                newcollection = Nothing
            Else
                newcollection.Fill(True, dt)
            End If

            DisconnectDataProcessingEvents(newcollection, dw, handler)

            Return newcollection

        End Function

#End Region

    End Class

End Namespace
