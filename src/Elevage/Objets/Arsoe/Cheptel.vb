Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports Microsoft.Data.SqlClient
Imports Lordaren.InterServices.Objets

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' A herd (cheptel): a tiers with its address, bovine category, cattle count and production
    ''' periods, read from ede.CHEPTEL. Other areas add their members in Cheptel.&lt;Area&gt;.vb.
    ''' </summary>
    <Serializable()>
    Partial Public Class Cheptel
        Inherits Tiers
        Implements IAdresse

#Region " Champs "

        ''' <summary>
        ''' The address fields stay Nothing on a herd built from its number alone until
        ''' FillEntityFromDataRow runs, so the IAdresse getters below turn Nothing into an empty
        ''' string.
        ''' </summary>
        Private _Destinataire1 As String
        Private _Destinataire2 As String
        Private _ComplementAdresse As String
        Private _AdresseVoie As String
        Private _DistributionSpeciale As String
        Private _CodePostal As String
        Private _Pays As String
        Private _CategorieCheptelBovin As String
        ''' <summary>
        ''' Filled from NbBovinsPresents, with a database NULL stored as 0.
        ''' </summary>
        Private _NombreBovinsPresents As Integer

        ''' <summary>
        ''' The production periods are a lazy cache: not serialized and not written by
        ''' InternalSerializeOwnedData, so after deserialization it is Nothing and the
        ''' PeriodesProduction getter reads it again.
        ''' </summary>
        <NonSerialized()> Private _PeriodesProduction As List(Of PeriodeProduction)

#End Region

#Region " Constructeurs "

        ''' <summary>A herd known by its number only (nothing read from the database).</summary>
        Protected Sub New(numero As IdentifiantCheptel)
            ' The identifier is set before any fill, so FillEntityFromDataRow keeps it instead of
            ' rebuilding it from the row's columns.
            MyBase.New()
            _NumeroTiers = numero
        End Sub

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " Sérialisation "

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Adds nothing of its own to info; the herd's own fields are written only through
            ' InternalSerializeOwnedData.
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' The base data is written first, then the nine fields in a fixed order;
        ''' InternalDeserializeOwnedData must read the same fields in the same order, so a new field
        ''' has to be added at the same place in both methods.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                .WriteObject(_Destinataire1)
                .WriteObject(_Destinataire2)
                .WriteObject(_ComplementAdresse)
                .WriteObject(_AdresseVoie)
                .WriteObject(_DistributionSpeciale)
                .WriteObject(_CodePostal)
                .WriteObject(_Pays)
                .WriteObject(_CategorieCheptelBovin)
                .WriteObject(_NombreBovinsPresents)
            End With
        End Sub

        ''' <summary>
        ''' Reads the base data, then the fields in exactly the order InternalSerializeOwnedData
        ''' wrote them; the bovine count comes back through CInt.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _Destinataire1 = CType(.ReadObject(), String)
                _Destinataire2 = CType(.ReadObject(), String)
                _ComplementAdresse = CType(.ReadObject(), String)
                _AdresseVoie = CType(.ReadObject(), String)
                _DistributionSpeciale = CType(.ReadObject(), String)
                _CodePostal = CType(.ReadObject(), String)
                _Pays = CType(.ReadObject(), String)
                _CategorieCheptelBovin = CType(.ReadObject(), String)
                _NombreBovinsPresents = CInt(.ReadObject())
            End With
        End Sub

#End Region

#Region " Membres de base "

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow)
            ' A herd loaded from its identifier keeps it, with its kind of tiers.
            If _NumeroTiers Is Nothing Then _NumeroTiers = New IdentifiantCheptel(dRow("CpCheptel").ToString(), dRow("NumCheptel").ToString())
            _Denomination = dRow("Denomination").ToString()
            _DenominationCourte = dRow("DenominationCourte").ToString()
            _Destinataire1 = dRow("Destinataire1").ToString()
            _Destinataire2 = dRow("Destinataire2").ToString()
            _ComplementAdresse = dRow("ComplementAdresse").ToString()
            _AdresseVoie = dRow("AdresseVoie").ToString()
            _DistributionSpeciale = dRow("DistributionSpeciale").ToString()
            _CodePostal = dRow("CodePostal").ToString()
            ' Commune is held by the base field and exposed through MyBase.Commune in the IAdresse
            ' section.
            _Commune = dRow("Commune").ToString()
            _Pays = dRow("Pays").ToString()
            _CategorieCheptelBovin = dRow("CategorieCheptelBovin").ToString()
            ' A NULL count gives 0, not an exception; for example a row with NbBovinsPresents NULL
            ' yields NombreBovinsPresents = 0.
            _NombreBovinsPresents = If(dRow.IsNull("NbBovinsPresents"), 0, CInt(dRow("NbBovinsPresents")))
            ' Clears the period cache so that after a reload the periods are read again for the
            ' herd.
            _PeriodesProduction = Nothing
        End Sub

        ''' <summary>
        ''' A reload reads the same stored procedure as Load, keyed by the herd's current number.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(NumeroCheptel)
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return FormattedNumeroTiers
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Cheptel"
            End Get
        End Property

#End Region

#Region " Propriétés "

        ''' <summary>
        ''' The constructors and FillEntityFromDataRow in this file store an IdentifiantCheptel in
        ''' _NumeroTiers, so the cast holds for herds built here.
        ''' </summary>
        Public ReadOnly Property NumeroCheptel As IdentifiantCheptel
            Get
                Return CType(_NumeroTiers, IdentifiantCheptel)
            End Get
        End Property

        ''' <summary>The farmer's name (dénomination).</summary>
        Public ReadOnly Property Denomination As String
            Get
                Return DenominationTiers
            End Get
        End Property

        ''' <summary>Bovine category code of the herd ("CPL…" for milk-recorded herds).</summary>
        Public ReadOnly Property CategorieCheptelBovin As String
            Get
                ' Gives an empty string, never Nothing, when no row has been read.
                Return If(_CategorieCheptelBovin, String.Empty)
            End Get
        End Property

        Public ReadOnly Property NombreBovinsPresents As Integer
            Get
                Return _NombreBovinsPresents
            End Get
        End Property

        ''' <summary>Production periods of the herd, per species, read once from the database.</summary>
        Public ReadOnly Property PeriodesProduction As List(Of PeriodeProduction)
            Get
                ' The first call reads from the database; later calls return the same list
                ' instance until FillEntityFromDataRow clears it. LoadCheptel returns an empty
                ' list rather than Nothing, so a herd without periods is not read again on every
                ' call.
                If _PeriodesProduction Is Nothing Then _PeriodesProduction = PeriodeProduction.LoadCheptel(NumeroCheptel)
                Return _PeriodesProduction
            End Get
        End Property

#End Region

#Region " IAdresse "

        Public ReadOnly Property Destinataire1 As String Implements IAdresse.Destinataire1
            Get
                Return If(_Destinataire1, String.Empty)
            End Get
        End Property

        Public ReadOnly Property Destinataire2 As String Implements IAdresse.Destinataire2
            Get
                Return If(_Destinataire2, String.Empty)
            End Get
        End Property

        Public ReadOnly Property ComplementAdresse As String Implements IAdresse.ComplementAdresse
            Get
                Return If(_ComplementAdresse, String.Empty)
            End Get
        End Property

        Public ReadOnly Property AdresseVoie As String Implements IAdresse.AdresseVoie
            Get
                Return If(_AdresseVoie, String.Empty)
            End Get
        End Property

        Public ReadOnly Property DistributionSpeciale As String Implements IAdresse.DistributionSpeciale
            Get
                Return If(_DistributionSpeciale, String.Empty)
            End Get
        End Property

        Public ReadOnly Property CodePostal As String Implements IAdresse.CodePostal
            Get
                Return If(_CodePostal, String.Empty)
            End Get
        End Property

        Public Overrides ReadOnly Property Commune As String Implements IAdresse.Commune
            Get
                ' The value comes from the base field filled from the Commune column.
                Return MyBase.Commune
            End Get
        End Property

        Public ReadOnly Property Pays As String Implements IAdresse.Pays
            Get
                Return If(_Pays, String.Empty)
            End Get
        End Property

        ''' <summary>Complement, street and special delivery lines, the empty ones left out.</summary>
        Public ReadOnly Property AdresseSeuleFormatted As String Implements IAdresse.AdresseSeuleFormatted
            Get
                ' Relies on the getters never returning Nothing; for example ComplementAdresse "",
                ' AdresseVoie "12 RUE DU MOULIN" and DistributionSpeciale "BP 5" give "12 RUE DU
                ' MOULIN", a line break and "BP 5".
                Return String.Join(Environment.NewLine, {ComplementAdresse, AdresseVoie, DistributionSpeciale}.Where(Function(l) l.Length > 0))
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
            Get
                ' Trim removes the separator when a part is empty: CodePostal "67000" with an
                ' empty Commune gives "67000", and both empty give "".
                Return (CodePostal & " " & Commune).Trim()
            End Get
        End Property

#End Region

#Region " Chargement "

        ''' <summary>The SQL parameters @CpCheptel and @NumCheptel of a herd number.</summary>
        Friend Shared Function ParametresCheptel(numero As IdentifiantCheptel) As SqlParameter()
            ' Shared, so Load and PeriodeProduction.LoadCheptel can build the parameters before
            ' any Cheptel exists; the contract and document loaders append their own parameters to
            ' this array.
            Return {New SqlParameter("@CpCheptel", numero.CodePays), New SqlParameter("@NumCheptel", numero.Numero)}
        End Function

        ''' <summary>The SQL parameters @CpCheptel and @NumCheptel of the herd.</summary>
        Friend Function ParametresCheptel() As SqlParameter()
            Return ParametresCheptel(NumeroCheptel)
        End Function

        Private Shared Function ReadData(numero As IdentifiantCheptel) As DataRow
            ' Returns the row of ede.sp_get_CHEPTEL for the number, or Nothing when the herd is
            ' unknown.
            Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEPTEL", ParametresCheptel(numero))
        End Function

        ''' <summary>The herd, or Nothing for an unknown or invalid number. The identifier's kind of tiers is kept.</summary>
        Public Shared Function Load(numero As IdentifiantCheptel) As Cheptel
            ' An invalid number never reaches the database; for example country "FR" with the
            ' 7-character number "6712345" returns Nothing at once.
            If numero Is Nothing OrElse Not numero.IsValid Then Return Nothing
            Dim dRow As DataRow = ReadData(numero)
            If dRow Is Nothing Then Return Nothing
            ' The instance is built from the caller's identifier first, so FillEntityFromDataRow
            ' keeps it and its kind of tiers; rebuilding it from the row would always give an
            ' Eleveur identifier.
            Dim chept As New Cheptel(numero)
            chept.FillEntityFromDataRow(dRow, 1)
            Return chept
        End Function

#End Region

    End Class

End Namespace
