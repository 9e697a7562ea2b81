' Represents one Octagri anomaly recorded for a herd, keyed by herd number, Octagri enterprise
' code and a synchronization indicator, and persists it through stored procedures. An instance is
' either loaded from a database row through Load and FillEntityFromDataRow, or built in memory
' from a Cheptel and a TiersOctagriCheckResult. The in-memory path fixes the key, copies the check
' outcome and derives species flags from active production periods. After creation only the
' follow-up status changes: OterStatut and the MarkStatut methods route through MajStatut, which
' validates the code against the status dictionary, raises change notifications and can save
' immediately. Icon properties turn the status and species flags into icon numbers for display and
' sorting.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets.Statistiques
Imports Lordaren.Core.UI
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.DictionarySpecialized
Imports Lordaren.InterServices.Objets
Imports Lordaren.Octagri
Imports Lordaren.Octagri.Objets
Imports Lordaren.Octagri.Process
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Statistiques
<Serializable()>
Public Class CheptelAnoOctagri
    Inherits NewEdeUpdatableDataEntity

#Region " Constructeurs "

    Private Const _NO_CODE_OCTAGRI As String = "Exxxxxxxxx"

    ''' <summary>
    ''' Charge sur la base l'anomalie Octagri correspondant au cheptel, à l'entreprise Octagri et à l'indicateur de synchronisation transmis.
    ''' </summary>
    ''' <param name="chept">Le cheptel.</param>
    ''' <param name="ent">L'entreprise Octagri associée au cheptel.</param>
    ''' <param name="indSynchro">L'indicateur de synchronisation.</param>
    ''' <returns>L'anomalie trouvée sur la base, ou nothing si aucune n'a été trouvée.</returns>
    ''' <exception cref="ArgumentNullException">Si chept ou ent vaut nothing</exception>
    Public Shared Function Load(ByVal chept As Cheptel, ByVal ent As EntrepriseOctagri, ByVal indSynchro As Byte) As CheptelAnoOctagri

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(chept, "chept")
        ArgumentNullException.ThrowIfNull(ent, "ent")

        Return CheptelAnoOctagri.Load(chept.NumeroCheptel, ent.CodeOctagri, indSynchro)

    End Function

    ''' <summary>
    ''' Returns Nothing when ReadData finds no row. A found row is passed to the row constructor
    ''' with row position 1.
    ''' </summary>
    Public Shared Function Load(ByVal numeroCheptel As IdentifiantCheptel, ByVal codeEntOctagri As String, ByVal indSynchro As Byte) As CheptelAnoOctagri

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(numeroCheptel, "numeroCheptel")

        Dim dRow As DataRow

        ' Charge les données
        dRow = ReadData(numeroCheptel, codeEntOctagri, indSynchro)
        If (Not dRow Is Nothing) Then
            Return New CheptelAnoOctagri(dRow, 1)
        Else
            Return Nothing
        End If

    End Function

#End Region

    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)

        MyBase.New(dRow, rowPosition)

    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        MyBase.New(info, context)

    End Sub

    ''' <summary>
    ''' Builds an anomaly in memory from a check result; nothing is written to the database here.
    ''' </summary>
    Public Sub New(ByVal chept As Cheptel, ckResult As TiersOctagriCheckResult)

        Dim prof As PeriodeProduction

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(chept, "chept")
        ArgumentNullException.ThrowIfNull(ckResult, "ckResult")

        _Cheptel = chept.NumeroCheptel
        ' Without an Octagri enterprise, the code falls back to the marker constant and the
        ' external id to an empty string, so LienHttpOctagri then receives an empty id.
        If (chept.EntrepriseOctagri Is Nothing) Then
            _CodeEntOctagri = _NO_CODE_OCTAGRI
            _IdEntOctagri = String.Empty
        Else
            _CodeEntOctagri = chept.EntrepriseOctagri.CodeOctagri
            _IdEntOctagri = chept.EntrepriseOctagri.ExternalTableId
        End If
        ' A new anomaly gets synchronization indicator 2 and the neutral status '-', the same
        ' value OterStatut restores; the anomaly date is the local time of creation.
        _Synchro = 2
        _CodeAnomalie = ckResult.Result
        _LibelleAnomalie = ckResult.UserMessage
        _DtAnomalie = Date.Now
        _Statut = "-"

        ' Only active production periods count, and several species flags can be set at once.
        ' Flags never matched stay False, and species codes other than B, O, C, P and V are
        ' ignored. For example, an active B period plus an inactive O period sets only _EstBovins.
        For Each prof In chept.PeriodesProduction
            If (prof.EstActif) Then
                Select Case prof.Espece
                    Case "B"
                        _EstBovins = True
                    Case "O"
                        _EstOvins = True
                    Case "C"
                        _EstCaprins = True
                    Case "P"
                        _EstPorcins = True
                    Case "V"
                        _EstVolailles = True
                End Select
            End If
        Next prof
        ' Category, breeder name and commune are copied for display only;
        ' InternalSaveEntityToDatabase does not send them.
        _Categorie = chept.CategorieCheptelBovin
        _NomEleveur = chept.Denomination
        _CommuneEleveur = chept.CommuneTiers
    End Sub

#Region " Sérialisation "

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Writes the owned fields after the base data in a fixed order, and
    ''' InternalDeserializeOwnedData reads them back in that same order. A field added or moved in
    ''' one method must be added or moved at the same position in the other.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(writer, "writer")

        MyBase.InternalSerializeOwnedData(writer, context)
        writer.WriteObject(_Cheptel)
        writer.WriteOptimized(_CodeEntOctagri)
        writer.WriteOptimized(_IdEntOctagri)
        writer.WriteOptimized(CShort(_Synchro))
        ' The anomaly code is written as its Int32 value and cast back to
        ' TiersOctagriCheckResultType when read.
        writer.WriteOptimized(CInt(_CodeAnomalie))
        writer.WriteOptimized(_LibelleAnomalie)
        writer.WriteOptimized(_DtAnomalie)
        writer.WriteOptimized(_Statut)
        writer.Write(_EstBovins)
        writer.Write(_EstOvins)
        writer.Write(_EstCaprins)
        writer.Write(_EstPorcins)
        writer.Write(_EstVolailles)
        writer.WriteOptimized(_Categorie)
        writer.WriteOptimized(_NomEleveur)
        writer.WriteOptimized(_CommuneEleveur)

    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(reader, "reader")

        MyBase.InternalDeserializeOwnedData(reader, context)
        With reader
            _Cheptel = CType(.ReadObject(), IdentifiantCheptel)
            _CodeEntOctagri = .ReadOptimizedString()
            _IdEntOctagri = .ReadOptimizedString()
            _Synchro = .ReadByte()
            _CodeAnomalie = CType(.ReadOptimizedInt32(), TiersOctagriCheckResultType)
            _LibelleAnomalie = .ReadOptimizedString()
            _DtAnomalie = .ReadOptimizedDateTime()
            _Statut = .ReadOptimizedString()
            _EstBovins = .ReadBoolean()
            _EstOvins = .ReadBoolean()
            _EstCaprins = .ReadBoolean()
            _EstPorcins = .ReadBoolean()
            _EstVolailles = .ReadBoolean()
            _Categorie = .ReadOptimizedString()
            _NomEleveur = .ReadOptimizedString()
            _CommuneEleveur = .ReadOptimizedString()
        End With

    End Sub

#End Region

#Region " Propriétés, Méthodes et Evènements "

    ''' <summary>
    ''' These are backing fields. Only _Statut changes after construction, loading or
    ''' deserialization, and only through MajStatut.
    ''' </summary>
    Private _Cheptel As IdentifiantCheptel
    Private _CodeEntOctagri As String
    Private _IdEntOctagri As String
    Private _Synchro As Byte
    Private _CodeAnomalie As TiersOctagriCheckResultType
    Private _LibelleAnomalie As String
    Private _DtAnomalie As Date
    Private _Statut As String
    Private _EstBovins As Boolean
    Private _EstOvins As Boolean
    Private _EstCaprins As Boolean
    Private _EstPorcins As Boolean
    Private _EstVolailles As Boolean
    Private _Categorie As String
    Private _NomEleveur As String
    Private _CommuneEleveur As String

    ''' <summary>
    ''' The business identity combines the formatted herd number, enterprise code and indicator. For
    ''' example, herd '1234567', code 'ABC' and indicator 2 give '01 234 567-ABC [2]'.
    ''' </summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            Return "{0}-{1} [{2}]".ToFormatInvariant(Me.CheptelFormatted, Me.CodeEntrepriseOctagri, Me.IndicateurSynchronisation)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "CheptelAnoOctagri"
        End Get
    End Property

    Public ReadOnly Property Cheptel() As IdentifiantCheptel
        Get
            Return _Cheptel
        End Get
    End Property

    Public ReadOnly Property CheptelFormatted As String
        Get
            ' A missing herd gives an empty string. Otherwise the number is parsed as Int64 and
            ' formatted with '00 000 000', which pads to eight digits and inserts the spaces, so
            ' '1234567' becomes '01 234 567'. A non-numeric number makes Int64.Parse throw.
            If (_Cheptel Is Nothing) Then
                Return String.Empty
            Else
                Return Int64.Parse(_Cheptel.Numero).ToString("00 000 000")
            End If
        End Get
    End Property

    Public ReadOnly Property CodeEntrepriseOctagri As String
        Get
            Return _CodeEntOctagri
        End Get
    End Property

    Public ReadOnly Property CodeEntrepriseOctagriFormatted As String
        Get
            ' The no-enterprise marker is shown as an empty string; any real code is returned as
            ' is.
            If (_CodeEntOctagri = _NO_CODE_OCTAGRI) Then
                Return String.Empty
            Else
                Return _CodeEntOctagri
            End If
        End Get
    End Property

    Public ReadOnly Property IdEntrepriseOctagri As String
        Get
            Return _IdEntOctagri
        End Get
    End Property

    Public ReadOnly Property LienHttpOctagri As Uri
        Get
            ' The link is built from the external id, which is empty when the anomaly was created
            ' for a herd without an enterprise.
            Return OctagriUriBuilder.BuildEnterpriseUri(_IdEntOctagri)
        End Get
    End Property

    Public ReadOnly Property IndicateurSynchronisation As Byte
        Get
            Return _Synchro
        End Get
    End Property

    Public ReadOnly Property CodeAnomalie As TiersOctagriCheckResultType
        Get
            Return _CodeAnomalie
        End Get
    End Property

    Public ReadOnly Property CodeAnomalieString As String
        Get
            ' Returns the numeric value of the anomaly enum as text, the same integer sent as
            ' @CodeAnomalie.
            Return CInt(_CodeAnomalie).ToString
        End Get
    End Property

    Public ReadOnly Property LibelleAnomalie As String
        Get
            Return _LibelleAnomalie
        End Get
    End Property

    Public ReadOnly Property Statut As String
        Get
            Return _Statut
        End Get
    End Property

    Public ReadOnly Property LibelleStatut() As String
        Get
            Dim statuts As StatutAnoCheptelOctagriDictionary

            ' A dictionary instance is fetched on each read. A status code it does not contain
            ' gives an empty label rather than an exception.
            statuts = StatutAnoCheptelOctagriDictionary.NewInstance()
            If (Not statuts.ContainsKey(_Statut)) Then
                Return String.Empty
            Else
                Return statuts(_Statut).LibRef
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sorting on this column uses the Statut text rather than the icon number.
    ''' </summary>
    <SortType(SortType.Text, "Statut")>
    Public ReadOnly Property IconeStatut() As Integer
        Get
            ' Each known status code maps to one icon, and '-' maps to no icon; any other code
            ' returns -1.
            Select Case _Statut
                Case "-"
                    Return BasicIcons.NoIcon
                Case "T"
                    Return BasicIcons.Ok
                Case "D"
                    Return LordarenIcons.Enveloppe
                Case "E"
                    Return LordarenIcons.Etoile
                Case "C"
                    Return LordarenIcons.Telephone
                Case "I"
                    Return LordarenIcons.LogoCA
                Case "X"
                    Return LordarenIcons.Ignorer
                Case Else
                    Return -1
            End Select
        End Get
    End Property

    Public ReadOnly Property DateAnomalie As Date
        Get
            Return _DtAnomalie
        End Get
    End Property

    Public ReadOnly Property EstBovins() As Boolean
        Get
            Return _EstBovins
        End Get
    End Property

    ''' <summary>
    ''' Sorting uses the EstBovins flag. The other species icon properties below follow the same
    ''' pattern with their own flag and icon.
    ''' </summary>
    <SortType(SortType.Icon, "EstBovins")>
    Public ReadOnly Property IconeEstBovins() As Integer
        Get
            If (Me.EstBovins) Then
                Return LordarenIcons.Bovins
            Else
                Return BasicIcons.NoIcon
            End If
        End Get
    End Property

    Public ReadOnly Property EstOvins() As Boolean
        Get
            Return _EstOvins
        End Get
    End Property

    <SortType(SortType.Icon, "EstOvins")>
    Public ReadOnly Property IconeEstOvins() As Integer
        Get
            If (Me.EstOvins) Then
                Return LordarenIcons.Ovins
            Else
                Return BasicIcons.NoIcon
            End If
        End Get
    End Property

    Public ReadOnly Property EstCaprins() As Boolean
        Get
            Return _EstCaprins
        End Get
    End Property

    <SortType(SortType.Icon, "EstCaprins")>
    Public ReadOnly Property IconeEstCaprins() As Integer
        Get
            If (Me.EstCaprins) Then
                Return LordarenIcons.Caprins
            Else
                Return BasicIcons.NoIcon
            End If
        End Get
    End Property

    Public ReadOnly Property EstPorcins() As Boolean
        Get
            Return _EstPorcins
        End Get
    End Property

    <SortType(SortType.Icon, "EstPorcins")>
    Public ReadOnly Property IconeEstPorcins() As Integer
        Get
            If (Me.EstPorcins) Then
                Return LordarenIcons.Porcins
            Else
                Return BasicIcons.NoIcon
            End If
        End Get
    End Property

    Public ReadOnly Property EstVolailles() As Boolean
        Get
            Return _EstVolailles
        End Get
    End Property

    <SortType(SortType.Icon, "EstVolailles")>
    Public ReadOnly Property IconeEstVolailles() As Integer
        Get
            If (Me.EstVolailles) Then
                Return LordarenIcons.Volailles
            Else
                Return BasicIcons.NoIcon
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each status method passes one fixed code to MajStatut; OterStatut resets to '-', the status
    ''' given to a newly built anomaly.
    ''' </summary>
    Public Function OterStatut(autoSave As Boolean) As Boolean
        Return Me.MajStatut("-", autoSave)
    End Function

    Public Function MarkStatutTraite(autoSave As Boolean) As Boolean
        Return Me.MajStatut("T", autoSave)
    End Function

    Public Function MarkStatutContacter(autoSave As Boolean) As Boolean
        Return Me.MajStatut("C", autoSave)
    End Function

    Public Function MarkStatutDossierEnvoye(autoSave As Boolean) As Boolean
        Return Me.MajStatut("D", autoSave)
    End Function

    Public Function MarkStatutExpertiser(autoSave As Boolean) As Boolean
        Return Me.MajStatut("E", autoSave)
    End Function

    Public Function MarkStatutVoirInterne(autoSave As Boolean) As Boolean
        Return Me.MajStatut("I", autoSave)
    End Function

    Public Function MarkStatutIgnorer(autoSave As Boolean) As Boolean
        Return Me.MajStatut("X", autoSave)
    End Function

    ''' <summary>
    ''' Returns False for an empty code or one absent from the status dictionary, leaving the status
    ''' unchanged. Returns True without raising events when the code is already current. Otherwise
    ''' it raises PropertyChanging and PropertyChanged for Statut and the two properties derived
    ''' from it. It then either saves and returns the save result, or returns True with the change
    ''' held in memory only.
    ''' </summary>
    Private Function MajStatut(st As String, autoSave As Boolean) As Boolean

        ' Validation d'entrée
        If (String.IsNullOrEmpty(st) = True) Then Return False
        If (StatutAnoCheptelOctagriDictionary.NewInstance().ContainsKey(st) = False) Then Return False

        ' Aucune modification
        If (st = _Statut) Then Return True

        ' Modification
        Me.OnPropertyChanging("Statut", "LibelleStatut", "IconeStatut")
        _Statut = st
        Me.OnPropertyChanged("Statut", "LibelleStatut", "IconeStatut")
        If (autoSave) Then
            Return Me.SaveToDatabase()
        Else
            Return True
        End If

    End Function

#End Region

#Region " Fonctions membres d'accès aux données et nécessaires au FrmAnoCheptelOctagri "

    ''' <summary>
    ''' Reads one row of the anomaly view by key, and a null herd gives Nothing without a query.
    ''' Only the herd number is sent, not its country code; FillEntityFromDataRow rebuilds the
    ''' identifier with 'FR'.
    ''' </summary>
    Private Shared Function ReadData(ByVal chept As IdentifiantCheptel, ByVal codeEntOctagri As String, ByVal indSynchro As Byte) As DataRow

        If (chept Is Nothing) Then
            Return Nothing
        Else
            Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure,
                                                           "stats.sp_get_V_ANO_CHEP_OCTAGRI",
                                                           New SqlParameter("@Cheptel", chept.Numero),
                                                           New SqlParameter("@CodeEntOctagri", codeEntOctagri),
                                                           New SqlParameter("@Synchro", indSynchro))
        End If

    End Function

    ''' <summary>
    ''' Reloading reuses the current key with the same lookup as Load.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
        Get
            Return ReadData(Me.Cheptel, Me.CodeEntrepriseOctagri, Me.IndicateurSynchronisation)
        End Get
    End Property

#End Region

#Region " Fonctions membres de mise à jour des données et nécessaires au FrmAnoCheptelOctagri "

    ''' <summary>
    ''' Sends the key, anomaly details and status to one action procedure, with mode passed as a
    ''' one-character code. The species flags, category, breeder name and commune are not
    ''' parameters. The query result goes to ProcessEntityWithUpdateResults, whose result is
    ''' returned.
    ''' </summary>
    Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean

        Dim qr As QueryResult

        Dim PrmMODE As New SqlParameter("@MODE", SqlDbType.Char, 1)
        ' The declared sizes set the widths: herd number 8 characters, enterprise code 10,
        ' external id 16 and anomaly label 250.
        Dim PrmCHEPTEL As New SqlParameter("@Cheptel", SqlDbType.Char, 8)
        Dim PrmCODEENTOCTAGRI As New SqlParameter("@CodeEntOctagri", SqlDbType.Char, 10)
        Dim PrmIDENTOCTAGRI As New SqlParameter("@IdEntOctagri", SqlDbType.Char, 16)
        Dim PrmSYNCHRO As New SqlParameter("@Synchro", SqlDbType.TinyInt)
        Dim PrmCODEANOMALIE As New SqlParameter("@CodeAnomalie", SqlDbType.Int)
        Dim PrmLIBELLEANOMALIE As New SqlParameter("@LibelleAnomalie", SqlDbType.VarChar, 250)
        Dim PrmDTANOMALIE As New SqlParameter("@DtAnomalie", SqlDbType.DateTime)
        Dim PrmSTATUT As New SqlParameter("@Statut", SqlDbType.Char, 1)

        PrmMODE.Value = MyBase.FillParameter(mode)
        PrmCHEPTEL.Value = MyBase.FillParameter(Me.Cheptel.Numero)
        PrmCODEENTOCTAGRI.Value = MyBase.FillParameter(Me.CodeEntrepriseOctagri)
        PrmIDENTOCTAGRI.Value = MyBase.FillParameter(Me.IdEntrepriseOctagri)
        PrmSYNCHRO.Value = MyBase.FillParameter(Me.IndicateurSynchronisation)
        PrmCODEANOMALIE.Value = MyBase.FillParameter(CInt(Me.CodeAnomalie))
        PrmLIBELLEANOMALIE.Value = MyBase.FillParameter(Me.LibelleAnomalie)
        PrmDTANOMALIE.Value = MyBase.FillParameter(Me.DateAnomalie)
        PrmSTATUT.Value = MyBase.FillParameter(Me.Statut)

        qr = Me.ExecuteNonQuery(CommandType.StoredProcedure,
                                   "stats.Action_ANO_CHEP_OCTAGRI",
                                   PrmMODE,
                                   PrmCHEPTEL,
                                   PrmCODEENTOCTAGRI,
                                   PrmIDENTOCTAGRI,
                                   PrmSYNCHRO,
                                   PrmCODEANOMALIE,
                                   PrmLIBELLEANOMALIE,
                                   PrmDTANOMALIE,
                                   PrmSTATUT)

        Return Me.ProcessEntityWithUpdateResults(qr)

    End Function

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)

        ' Contrôles préalables
        ArgumentNullException.ThrowIfNull(dRow, "dRow")

        ' The row holds only the herd number, so every loaded anomaly gets the country code 'FR'.
        _Cheptel = New IdentifiantCheptel("FR", dRow("Cheptel").ToString)
        _CodeEntOctagri = dRow("CodeEntOctagri").ToString
        ' Nullable columns become empty strings. The other columns are converted directly and must
        ' hold values of the expected type.
        _IdEntOctagri = If(dRow.IsNull("IdEntOctagri"), String.Empty, dRow("IdEntOctagri").ToString)
        _Synchro = CType(dRow("Synchro"), Byte)
        _CodeAnomalie = CType(dRow("CodeAnomalie"), TiersOctagriCheckResultType)
        _LibelleAnomalie = dRow("LibelleAnomalie").ToString
        _DtAnomalie = CDate(dRow("DtAnomalie"))
        _Statut = dRow("Statut").ToString
        _EstBovins = CType(dRow("EstBovins"), Boolean)
        _EstOvins = CType(dRow("EstOvins"), Boolean)
        _EstCaprins = CType(dRow("EstCaprins"), Boolean)
        _EstPorcins = CType(dRow("EstPorcins"), Boolean)
        _EstVolailles = CType(dRow("EstVolailles"), Boolean)
        _Categorie = If(dRow.IsNull("Categorie"), String.Empty, dRow("Categorie").ToString)
        _NomEleveur = If(dRow.IsNull("NomEleveur"), String.Empty, dRow("NomEleveur").ToString)
        _CommuneEleveur = If(dRow.IsNull("Commune"), String.Empty, dRow("Commune").ToString)

    End Sub

    ''' <summary>
    ''' These read-only display values are filled from the row or the constructor; they are
    ''' serialized but not written back by InternalSaveEntityToDatabase.
    ''' </summary>
    Public ReadOnly Property Categorie As String
        Get
            Return _Categorie
        End Get
    End Property

    Public ReadOnly Property NomEleveur As String
        Get
            Return _NomEleveur
        End Get
    End Property

    Public ReadOnly Property CommuneEleveur As String
        Get
            Return _CommuneEleveur
        End Get
    End Property

#End Region

End Class
End Namespace
