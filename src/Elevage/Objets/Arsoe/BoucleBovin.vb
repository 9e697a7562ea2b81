Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' Cattle ear tag of a herd, read from ede.BOUC_BOVIN: the animal number it carries, its type
    ''' ("4" = classic, "8" = R2), electronic type ("" conventional, "HDX", "FDX"), order and delivery dates.
    ''' </summary>
    <Serializable()>
    Public Class BoucleBovin
        Inherits DataEntity

        ''' <summary>
        ''' These fields are set in FillEntityFromDataRow, an overridden method rather than a
        ''' constructor, so they cannot be declared ReadOnly.
        ''' </summary>
        Private _Bovin As IdentifiantBovin
        Private _TypeElectronique As String
        Private _DateCommande As DateOnly
        Private _DateAttribution As DateOnly

        ''' <summary>
        ''' Private, so tags cannot be built outside this class. The row and its position go
        ''' straight to DataEntity, and this class adds nothing of its own.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Deserialization constructor needed by the Serializable pattern. It passes the stored
        ''' state to DataEntity.
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException before any column is read. The animal identifier is built
        ''' from the CpBovin and NumBovin columns, and the order and delivery dates are converted
        ''' from the DtCommande and DtAttribution columns by DateOnlyHelper.FromDB.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow)
            _Bovin = New IdentifiantBovin(dRow("CpBovin").ToString(), dRow("NumBovin").ToString())
            _TypeElectronique = dRow("TypeElectronique").ToString()
            _DateCommande = DateOnlyHelper.FromDB(dRow, "DtCommande")
            _DateAttribution = DateOnlyHelper.FromDB(dRow, "DtAttribution")
        End Sub

        ''' <summary>
        ''' A single tag cannot be reread from the database. The getter always throws through
        ''' ThrowNoReloadSupportException, and the Return Nothing only closes the code path.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ThrowNoReloadSupportException()
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The identity is the formatted number of the animal, not of the tag itself.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _Bovin.IdentifiantBovinFormatted
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                ' Fixed label for this kind of business entity.
                Return "Boucle bovine"
            End Get
        End Property

        ''' <summary>Number of the animal that the tag identifies.</summary>
        Public ReadOnly Property Bovin As IdentifiantBovin
            Get
                ' Filled from the row's CpBovin and NumBovin columns.
                Return _Bovin
            End Get
        End Property

        Public ReadOnly Property TypeElectronique As String
            Get
                Return _TypeElectronique
            End Get
        End Property

        Public ReadOnly Property DateCommande As DateOnly
            Get
                Return _DateCommande
            End Get
        End Property

        ''' <summary>Delivery date of the tag to the herd.</summary>
        Public ReadOnly Property DateAttribution As DateOnly
            Get
                Return _DateAttribution
            End Get
        End Property

        ''' <summary>Date of the last load of the tags file.</summary>
        Public Shared ReadOnly Property DateChargementFichier As Date
            Get
                ' Queried again on every read. ExecuteScalar gives Nothing when no row comes back
                ' and DBNull when the column is null. Both map to Date.MinValue, so callers can
                ' test for MinValue to mean no load is recorded.
                Dim dt As Object = NewEdeDataWorker.NewInstance().ExecuteScalar(CommandType.StoredProcedure, "ede.sp_get_BOUC_BOVIN_DtChargement")
                Return If(dt Is Nothing OrElse IsDBNull(dt), Date.MinValue, CDate(dt))
            End Get
        End Property

    End Class

    ''' <summary>Cattle ear tags.</summary>
    <Serializable()>
    Public Class BoucleBovinCollection
        Inherits BaseDataEntityCollection(Of BoucleBovin)

        Protected Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Tags of a herd ordered between two dates, of one tag type, whose electronic type is like
        ''' typeElectronique ("%" = any).
        ''' </summary>
        Public Shared Function LoadElec(chep As IdentifiantCheptel, debut As DateOnly, fin As DateOnly, typeBoucle As String, typeElectronique As String) As BoucleBovinCollection
            Dim coll As New BoucleBovinCollection()
            ' The herd parameters come first, then the period and the two type filters. Both dates
            ' are sent as DateTime at midnight at the start of their day. Passing "%" as
            ' typeElectronique keeps every electronic type. Fill loads one BoucleBovin per
            ' returned row.
            coll.Fill(NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_BOUC_BOVIN_Elec",
                Cheptel.ParametresCheptel(chep).Concat({New SqlParameter("@DtDebut", debut.ToDateTime(TimeOnly.MinValue)), New SqlParameter("@DtFin", fin.ToDateTime(TimeOnly.MinValue)),
                                                        New SqlParameter("@TypeBoucle", typeBoucle), New SqlParameter("@TypeElectronique", typeElectronique)}).ToArray()))
            Return coll
        End Function

    End Class

    ''' <summary>Conventional cattle tags (N98) delivered to a herd.</summary>
    <Serializable()>
    Public Class BoucleNaissBovinCollection
        Inherits BaseDataEntityCollection(Of BoucleBovin)

        Protected Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Builds a collection from tags already in memory, with no database query. A filtered
        ''' subset of another collection can then use NombreBouclesPlus2Ans.
        ''' </summary>
        Public Shared Function NewInstance(boucles As IEnumerable(Of BoucleBovin)) As BoucleNaissBovinCollection
            Dim coll As New BoucleNaissBovinCollection()
            coll.InitializeCollection(boucles)
            Return coll
        End Function

        ''' <summary>Tags of the herd still available (not put on an animal).</summary>
        Friend Shared Function LoadStockDisponible(chep As IdentifiantCheptel) As BoucleNaissBovinCollection
            Dim coll As New BoucleNaissBovinCollection()
            ' Each read of Cheptel.StockN98Disponible runs this procedure again. The only
            ' parameters are the herd's.
            coll.Fill(NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_BOUC_BOVIN_StockN98", Cheptel.ParametresCheptel(chep)))
            Return coll
        End Function

        ''' <summary>Tags delivered more than 2 years ago.</summary>
        Public ReadOnly Property NombreBouclesPlus2Ans As Integer
            Get
                ' The limit is recomputed from today on each read. AddYears on 29 February gives
                ' 28 February.
                Dim limite As DateOnly = DateOnlyHelper.Now.AddYears(-2)
                ' The comparison is strict. A tag delivered exactly two years ago to the day is
                ' not counted; one delivered the day before is.
                Return Me.Where(Function(b) b.DateAttribution < limite).Count()
            End Get
        End Property

        ''' <summary>Boucles N98 (conventionnelles) du cheptel commandées entre deux dates.</summary>
        Public Shared Function Load(chept As Cheptel, debut As DateOnly, fin As DateOnly) As BoucleNaissBovinCollection
            Dim coll As New BoucleNaissBovinCollection()
            ' Unlike LoadElec, the dates here are passed as DateOnly values, not converted to
            ' DateTime.
            coll.Fill(NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_BOUC_BOVIN_N98_Periode",
                chept.ParametresCheptel().Concat({New SqlParameter("@DtDebut", debut), New SqlParameter("@DtFin", fin)}).ToArray()))
            Return coll
        End Function

    End Class

End Namespace
