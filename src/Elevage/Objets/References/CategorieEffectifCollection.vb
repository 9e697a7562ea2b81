' Loads CategorieEffectif reference rows into a typed, serializable collection, either the whole
' table or only the rows for one ModeExtractionEffectif. Each public Load overload forwards to a
' private InternalLoad. InternalLoad creates a data worker and an empty collection, connects the
' optional handler, and fetches a DataTable. It then fills the collection from that table and
' disconnects the handler. The constructors are private, so instances come only from NewInstance
' or Load.
Imports Lordaren.Arsoe.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports GallaTor.Extensions
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Microsoft.Data.SqlClient
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace Elevage.Objets.References

    ''' <summary>
    ''' Sealed collection whose storage, filling and serialization come from the generic base; it
    ''' adds only the factories and the two loading queries.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CategorieEffectifCollection
        Inherits NewBaseEdeUpdatableDataEntityCollection(Of CategorieEffectif)

#Region " CONSTRUCTEUR "

        ' ====================================================================================================
        ' CONSTRUCTEUR
        ' ====================================================================================================

        Private Sub New()
            ' Private so that callers must go through NewInstance or a Load overload.
            MyBase.New()
        End Sub

        ' ====================================================================================================
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Used on the runtime deserialization path; all state is restored by the base class.
            MyBase.New(info, context)
        End Sub

        ' ====================================================================================================
        Public Shared Function NewInstance() As CategorieEffectifCollection
            Return New CategorieEffectifCollection()
        End Function

        ' ====================================================================================================
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of CategorieEffectif)) As CategorieEffectifCollection
            Dim col As CategorieEffectifCollection = NewInstance()
            ' Wraps an already computed sequence, for example a LINQ filter over another
            ' collection, back into this type.
            col.InitializeCollection(queryResult)
            Return col
        End Function

#End Region

        <Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Writes only what the base writes, matching the serialization constructor above,
            ' which also reads only through the base.
            MyBase.GetObjectData(info, context)
        End Sub

#Region " LOAD METHODS "

        ' ===================================================================================================
        ' TYPE:			Collection de éléments
        ' OBJET:		Fonction gérant le chargement d'une collection de éléments
        ' MODIFS:		Date - Nom - Description				
        ' ===================================================================================================
        Public Overloads Shared Function Load() As CategorieEffectifCollection
            ' The named Nothing argument selects the handler-only InternalLoad overload, so the
            ' table is loaded with no handler attached.
            Return InternalLoad(handler:=Nothing)
        End Function

        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CategorieEffectifCollection
            Return InternalLoad(handler)
        End Function

        ' ===================================================================================================
        ' TYPE:			Collection de éléments
        ' OBJET:		Fonction gérant le chargement d'une liste de catégories pour un mode d'extraction donné
        ' MODIFS:		Date - Nom - Description				
        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal mode As ModeExtractionEffectif) As CategorieEffectifCollection
            ' Same as the handler overload, with Nothing as the handler.
            Return InternalLoad(mode, handler:=Nothing)
        End Function

        ' ===================================================================================================
        Public Overloads Shared Function Load(ByVal mode As ModeExtractionEffectif, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CategorieEffectifCollection
            Return InternalLoad(mode, handler)
        End Function

#Region " CORE METHODS "

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CategorieEffectifCollection
            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim col As CategorieEffectifCollection = NewInstance()

            ' Connexion aux événements
            ConnectDataProcessingEvents(col, dWork, handler)

            ' Récupération des éléments et chargement de la collection
            Dim dt As DataTable = dWork.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_EFF_CATEGORIE")
            ' A Nothing table makes the method return Nothing rather than an empty collection, so
            ' callers must test the result. In that case the disconnect below receives Nothing as
            ' the collection.
            If (dt Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, dt)
            End If

            ' Déconnexion des événements
            DisconnectDataProcessingEvents(col, dWork, handler)

            Return col

        End Function

        ' ===================================================================================================
        Private Overloads Shared Function InternalLoad(ByVal mode As ModeExtractionEffectif, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CategorieEffectifCollection
            ' mode is required because its IdModeExtraction becomes the @CdModeExtraction
            ' parameter; the value is bound through a SqlParameter, not concatenated into the SQL
            ' text.
            ArgumentNullException.ThrowIfNull(mode, "mode")

            Dim dWork As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim col As CategorieEffectifCollection = NewInstance()

            ' Connexion aux événements
            ConnectDataProcessingEvents(col, dWork, handler)

            ' Récupération des éléments et chargement de la collection
            Dim dt As DataTable = dWork.GetDataTable(handler, CommandType.Text, "SELECT * FROM ref.EFF_CATEGORIE WHERE CdModeExtraction=@CdModeExtraction " & _
                                                                                "ORDER BY Sexe ASC, EstVache ASC, LimiteAgeDebut ASC", _
                                                    New SqlParameter("@CdModeExtraction", mode.IdModeExtraction))

            ' Rows arrive sorted by Sexe, then EstVache, then LimiteAgeDebut, all ascending, so
            ' within one Sexe and EstVache pair the categories run by increasing LimiteAgeDebut. A
            ' Nothing table again yields a Nothing result.
            If (dt Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, dt)
            End If

            ' Déconnexion des événements
            DisconnectDataProcessingEvents(col, dWork, handler)

            Return col

        End Function

#End Region

#End Region

    End Class

End Namespace
