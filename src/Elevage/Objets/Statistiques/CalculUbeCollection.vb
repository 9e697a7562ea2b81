' Loads CalculUbe rows into a serializable collection, either for one herd or for a year and an
' optional department. It runs a stored procedure through a data worker and fills the collection
' from the returned table. The public Load overloads only check arguments and pass them, with an
' optional progress handler, to one of two private InternalLoad methods. Each InternalLoad
' attaches the handler around the query, then fills the collection or returns Nothing when no
' table comes back. NewInstance builds empty or pre-filled collections without touching the
' database.
Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Statistiques
<Serializable()>
Public NotInheritable Class CalculUbeCollection
    Inherits NewBaseEdeUpdatableDataEntityCollection(Of CalculUbe)

#Region " Constructeurs "

    ''' <summary>
    ''' Constructeur de la classe pour usage exclusif par les méthodes Load()
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor that hands the stream to the base class; GetObjectData below
    ''' adds nothing beyond the base either.
    ''' </summary>
    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Initialise une nouvelle instance de la collection
    ''' </summary>
    ''' <returns>La nouvelle collection vide</returns>
    Public Shared Function NewInstance() As CalculUbeCollection
        Return New CalculUbeCollection
    End Function

    ''' <summary>
    ''' Initialise une nouvelle instance de la collection et la remplit à partir d'un résultat de requête existant
    ''' </summary>
    ''' <param name="queryResult">La source</param>
    ''' <returns>La nouvelle collection remplie</returns>
    Public Shared Function NewInstance(queryResult As IEnumerable(Of CalculUbe)) As CalculUbeCollection
        Dim col As CalculUbeCollection

        col = NewInstance()
        ' Filling goes through InitializeCollection on the empty collection built just above, so
        ' both NewInstance overloads start from the same private constructor.
        col.InitializeCollection(queryResult)
        Return col
    End Function

#End Region

#Region " Construction et customisation de la version sérialisée "

    ''' <summary>
    ''' Alimente la version serialisée de la collection 
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

#Region " Chargement des données "

    Public Shared Function Load(chept As Cheptel) As CalculUbeCollection

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(chept, "chept")

        ' Only the herd identifier is used; the rest of the Cheptel object is ignored.
        Return CalculUbeCollection.InternalLoad(chept.NumeroCheptel, Nothing)

    End Function

    Public Shared Function Load(chept As Cheptel, handler As EventHandler(Of DataProcessingEventArgs)) As CalculUbeCollection

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(chept, "chept")

        Return CalculUbeCollection.InternalLoad(chept.NumeroCheptel, handler)

    End Function

    Public Shared Function Load(numeroCheptel As IdentifiantCheptel) As CalculUbeCollection

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(numeroCheptel, "numeroCheptel")

        Return CalculUbeCollection.InternalLoad(numeroCheptel, Nothing)

    End Function

    Public Shared Function Load(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As CalculUbeCollection

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(numeroCheptel, "numeroCheptel")

        Return CalculUbeCollection.InternalLoad(numeroCheptel, handler)

    End Function

    ''' <summary>
    ''' There is no null check here. A missing year is rejected in InternalLoad, while a dept equal
    ''' to Nothing is allowed and replaced by '%' there.
    ''' </summary>
    Public Shared Function Load(an As Annee, dept As Departement) As CalculUbeCollection
        Return CalculUbeCollection.InternalLoad(an, dept, Nothing)
    End Function

    Public Shared Function Load(an As Annee, dept As Departement, handler As EventHandler(Of DataProcessingEventArgs)) As CalculUbeCollection
        Return CalculUbeCollection.InternalLoad(an, dept, handler)
    End Function

    Private Shared Function InternalLoad(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As CalculUbeCollection

        Dim dtw As NewLordarenDataWorker
        Dim col As CalculUbeCollection
        Dim dt As DataTable

        ' Initialise le DataWorker et la collection
        dtw = NewEdeDataWorker.NewInstance()
        col = CalculUbeCollection.NewInstance()
        ' The handler is attached before the query and detached right after, so it only receives
        ' data processing events raised while this query runs.
        BaseDataEntityCollection(Of CalculUbe).ConnectDataProcessingEvents(col, dtw, handler)
        ' Both parts of the herd identifier, country code and number, are sent to the procedure.
        dt = dtw.GetDataTable(handler,
                              CommandType.StoredProcedure,
                              "stats.sp_getcol_CALCUL_UBE_Cheptel",
                              New SqlParameter("@CpCheptel", numeroCheptel.CodePays),
                              New SqlParameter("@NumCheptel", numeroCheptel.Numero))
        BaseDataEntityCollection(Of CalculUbe).DisconnectDataProcessingEvents(col, dtw, handler)
        ' A missing table yields Nothing rather than an empty collection, so callers must test the
        ' result before use.
        If (dt Is Nothing) Then
            col = Nothing
        Else
            col.Fill(True, dt)
        End If

        Return col

    End Function

    Private Shared Function InternalLoad(an As Annee, dept As Departement, handler As EventHandler(Of DataProcessingEventArgs)) As CalculUbeCollection

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(an, "an")

        Dim dtw As NewLordarenDataWorker
        Dim col As CalculUbeCollection
        Dim dt As DataTable
        Dim strDept As String

        ' Initialise le DataWorker et la collection
        dtw = NewEdeDataWorker.NewInstance()
        col = CalculUbeCollection.NewInstance()
        ' When dept equals Nothing, '%' is sent in place of a department number. Otherwise the
        ' department goes out as its invariant number string.
        strDept = If(dept = Nothing, "%", dept.ToNumberInvariantString)
        ' This follows the same connect, query, disconnect and null-table handling as the herd
        ' overload, against the year-and-department procedure.
        BaseDataEntityCollection(Of CalculUbe).ConnectDataProcessingEvents(col, dtw, handler)
        dt = dtw.GetDataTable(handler,
                              CommandType.StoredProcedure,
                              "stats.sp_getcol_CALCUL_UBE",
                              New SqlParameter("@CdAnnee", an.Notation2Chiffres),
                              New SqlParameter("@Departement", strDept))
        BaseDataEntityCollection(Of CalculUbe).DisconnectDataProcessingEvents(col, dtw, handler)
        If (dt Is Nothing) Then
            col = Nothing
        Else
            col.Fill(True, dt)
        End If

        Return col

    End Function

#End Region

End Class
End Namespace
