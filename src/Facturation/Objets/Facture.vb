Imports System.Reflection
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>
  ''' Facture d'une cotisation, lue dans ede.FAC_FACTURE : le tiers et son adresse, les montants, le
  ''' statut de paiement (P payée, I impayée, A en attente), le titre de recette.
  ''' </summary>
  <Serializable()>
  Partial Public Class Facture
    Inherits DataEntity

#Region " Champs "

    Private _IdFacture As Integer
    Private _IdCotisation As Integer
    Private _CodeOrganisme As String
    Private _NumeroTiers As IdentifiantCheptel
    Private _NumeroOrdre As Integer
    Private _Destinataire1 As String
    Private _Destinataire2 As String
    Private _ComplementAdresse As String
    Private _AdresseVoie As String
    Private _DistributionSpeciale As String
    Private _CodePostal As String
    Private _Commune As String
    Private _Total As Montant
    Private _RestePayer As Decimal
    Private _CodeStatut As String
    Private _LibelleModePaiement As String
    Private _NumeroTitre As Integer
    Private _DateTitre As DateOnly
    Private _DateValeur As DateOnly
    Private _Annule As Boolean
    ''' <summary>
    ''' Lazy caches for Tiers and ComplementCotisation. NonSerialized keeps them out of
    ''' ChampsSerialises, so a deserialized invoice starts with Nothing here and reloads them from
    ''' the database on first access.
    ''' </summary>
    <NonSerialized()> Private _Tiers As Tiers
    <NonSerialized()> Private _ComplementCotisation As Cotisation

    ''' <summary>Les champs écrits par le sérialiseur, dans un ordre fixe.</summary>
    Private Shared ReadOnly ChampsSerialises As FieldInfo() =
      GetType(Facture).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).
        Where(Function(f) Not f.IsNotSerialized).OrderBy(Function(f) f.Name).ToArray()

#End Region

#Region " Constructeurs "

    Protected Sub New()
    End Sub

    Protected Sub New(dRow As DataRow, rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub

#End Region

#Region " Sérialisation "

    ''' <summary>
    ''' Writes the base entity data first, then each serialized field in ChampsSerialises order,
    ''' which is alphabetical by field name. InternalDeserializeOwnedData reads in exactly this
    ''' order, so adding, removing or renaming a private field shifts the sequence and streams
    ''' written before the change no longer line up.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
      MyBase.InternalSerializeOwnedData(writer, context)
      For Each f As FieldInfo In ChampsSerialises
        writer.WriteObject(f.GetValue(Me))
      Next
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
      MyBase.InternalDeserializeOwnedData(reader, context)
      For Each f As FieldInfo In ChampsSerialises
        ' SetValue receives whatever ReadObject returns next in the sequence, so each value must
        ' fit the field's type or the call throws.
        f.SetValue(Me, reader.ReadObject())
      Next
    End Sub

#End Region

#Region " Chargement "

    ''' <summary>
    ''' Copies the columns of the FAC_FACTURE row into the fields, and a Nothing row throws
    ''' ArgumentNullException. Text columns turn DBNull into an empty string through ToString, while
    ''' DBNull in a numeric, boolean or DtValeur column makes CInt, CDec, CBool or CDate throw.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow)
      _IdFacture = CInt(dRow("IdFacture"))
      _IdCotisation = CInt(dRow("IdCotisation"))
      _CodeOrganisme = dRow("CdOrganisme").ToString()
      ' Le tiers facturé garde son type (éleveur, secteur ...).
      _NumeroTiers = New IdentifiantCheptel(New IdentifiantTiers(dRow("NumeroTiers").ToString(), CType(CInt(dRow("TypeTiers")), Core.Entities.TypeTiersEnum)))
      _NumeroOrdre = CInt(dRow("NumeroOrdre"))
      _Destinataire1 = dRow("Destinataire1").ToString()
      _Destinataire2 = dRow("Destinataire2").ToString()
      _ComplementAdresse = dRow("ComplementAdresse").ToString()
      _AdresseVoie = dRow("AdresseVoie").ToString()
      _DistributionSpeciale = dRow("DistributionSpeciale").ToString()
      _CodePostal = dRow("CodePostal").ToString()
      _Commune = dRow("Commune").ToString()
      _Total = New Montant(CDec(dRow("MontantHT")), CDec(dRow("MontantTva")))
      _RestePayer = CDec(dRow("RestePayer"))
      _CodeStatut = dRow("CdStatut").ToString()
      _LibelleModePaiement = dRow("LibModePaiement").ToString()
      ' A null NumeroTitre becomes 0, but LibelleNumeroTitre decides whether a title exists from
      ' DateTitre, not from this number.
      _NumeroTitre = If(dRow.IsNull("NumeroTitre"), 0, CInt(dRow("NumeroTitre")))
      _DateTitre = DateOnlyHelper.FromDB(dRow, "DtTitre")
      ' Unlike DtTitre, DtValeur goes straight through CDate, so this column must not be null.
      _DateValeur = DateOnly.FromDateTime(CDate(dRow("DtValeur")))
      _Annule = CBool(dRow("Annule"))
      ' Clearing the caches on every fill means a refresh through ReloadDataRow also drops a
      ' previously loaded Tiers and Cotisation, so they are fetched again from the refreshed
      ' identifiers.
      _Tiers = Nothing
      _ComplementCotisation = Nothing
    End Sub

    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
      Get
        ' Re-reads the row for the current _IdFacture with the same procedure that Load uses.
        Return ReadData(_IdFacture)
      End Get
    End Property

    Private Shared Function ReadData(idFacture As Integer) As DataRow
      Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_FAC_FACTURE_Id", New SqlParameter("@IdFacture", idFacture))
    End Function

    ''' <summary>La facture, ou Nothing si elle n'existe pas.</summary>
    Public Shared Function Load(idFacture As Int32) As Facture
      Dim dRow As DataRow = ReadData(idFacture)
      ' A missing invoice yields Nothing rather than an exception, and a found row is built with
      ' row position 1.
      Return If(dRow Is Nothing, Nothing, New Facture(dRow, 1))
    End Function

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' The formatted tiers number, a space, then the four-digit order number, so order 42 ends
        ' the identity with 0042.
        Return NumeroTiersComplet & " " & LibelleNumeroOrdre
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Facture"
      End Get
    End Property

#End Region

#Region " Propriétés "

    Public ReadOnly Property IdFacture As Integer
      Get
        Return _IdFacture
      End Get
    End Property

    Public ReadOnly Property CodeOrganisme As String
      Get
        Return _CodeOrganisme
      End Get
    End Property

    Public ReadOnly Property NumeroTiers As IdentifiantCheptel
      Get
        Return _NumeroTiers
      End Get
    End Property

    Public ReadOnly Property NumeroTiersComplet As String
      Get
        Return _NumeroTiers.IdentifiantTiersFormatted
      End Get
    End Property

    ''' <summary>Le cheptel facturé, lu à la première demande.</summary>
    Public ReadOnly Property Tiers As Tiers
      Get
        ' Cheptel.Load runs only while the cache is Nothing, so a Nothing result is not kept and
        ' the lookup repeats on each access.
        If _Tiers Is Nothing Then _Tiers = Elevage.Objets.Arsoe.Cheptel.Load(_NumeroTiers)
        Return _Tiers
      End Get
    End Property

    ''' <summary>La cotisation facturée.</summary>
    Public ReadOnly Property ComplementCotisation As Cotisation
      Get
        ' Same lazy pattern keyed on _IdCotisation, where a Nothing result from LoadId is likewise
        ' not cached.
        If _ComplementCotisation Is Nothing Then _ComplementCotisation = Cotisation.LoadId(_IdCotisation)
        Return _ComplementCotisation
      End Get
    End Property

    Public ReadOnly Property NumeroOrdre As Integer
      Get
        Return _NumeroOrdre
      End Get
    End Property

    Public ReadOnly Property LibelleNumeroOrdre As String
      Get
        ' Zero-padded to four digits with the invariant culture: 7 gives 0007, while 12345 keeps
        ' all five digits because a custom format never truncates.
        Return _NumeroOrdre.ToString("0000", Globalization.CultureInfo.InvariantCulture)
      End Get
    End Property

    Public ReadOnly Property Destinataire1 As String
      Get
        Return _Destinataire1
      End Get
    End Property

    Public ReadOnly Property Destinataire2 As String
      Get
        Return _Destinataire2
      End Get
    End Property

    Public ReadOnly Property ComplementAdresse As String
      Get
        Return _ComplementAdresse
      End Get
    End Property

    Public ReadOnly Property AdresseVoie As String
      Get
        Return _AdresseVoie
      End Get
    End Property

    Public ReadOnly Property DistributionSpeciale As String
      Get
        Return _DistributionSpeciale
      End Get
    End Property

    Public ReadOnly Property CodePostal As String
      Get
        Return _CodePostal
      End Get
    End Property

    Public ReadOnly Property Commune As String
      Get
        Return _Commune
      End Get
    End Property

    ''' <summary>Complément, voie et distribution spéciale, les vides omis.</summary>
    Public ReadOnly Property AdresseSeuleFormatted As String
      Get
        ' Nothing and empty parts are skipped, so parts A, empty and C give "A C". Parts made only
        ' of spaces are kept.
        Return String.Join(" ", {_ComplementAdresse, _AdresseVoie, _DistributionSpeciale}.Where(Function(l) Not String.IsNullOrEmpty(l)))
      End Get
    End Property

    ''' <summary>Le montant de la facture.</summary>
    Public ReadOnly Property Total As Montant
      Get
        Return _Total
      End Get
    End Property

    ''' <summary>Le montant net de la facture : son total.</summary>
    Public ReadOnly Property Net As Montant
      Get
        ' Net and Total return the same Montant, with no deduction applied here.
        Return _Total
      End Get
    End Property

    ''' <summary>Le total TTC.</summary>
    Public ReadOnly Property MontantTotal As Decimal
      Get
        ' EtatCompteEleveur adds up this TTC value, not RestePayer.
        Return _Total.Ttc
      End Get
    End Property

    Public ReadOnly Property RestePayer As Decimal
      Get
        Return _RestePayer
      End Get
    End Property

    ''' <summary>P payée, I impayée, A en attente.</summary>
    Public ReadOnly Property CodeStatut As String
      Get
        Return _CodeStatut
      End Get
    End Property

    Public ReadOnly Property LibelleStatutCourt As String
      Get
        ' Cancellation is checked before the payment code, so a cancelled invoice with code P
        ' still shows Annulée.
        If _Annule Then Return "Annulée"
        Select Case _CodeStatut
          Case "P" : Return "Payée"
          Case "A" : Return "En attente"
          ' Any code other than P or A, including an empty one, is labelled Impayée, the same
          ' fallback that EtatCompteEleveur.Ajouter uses.
          Case Else : Return "Impayée"
        End Select
      End Get
    End Property

    Public ReadOnly Property LibelleModePaiement As String
      Get
        Return _LibelleModePaiement
      End Get
    End Property

    Public ReadOnly Property NumeroTitre As Integer
      Get
        Return _NumeroTitre
      End Get
    End Property

    ''' <summary>Le numéro du titre de recette sur 7 chiffres, vide sans titre.</summary>
    Public ReadOnly Property LibelleNumeroTitre As String
      Get
        ' Only DateTitre decides whether a title exists: DateOnly.MinValue gives an empty label
        ' even with a non-zero number, and otherwise number 1234 gives 0001234.
        Return If(_DateTitre = DateOnly.MinValue, String.Empty, _NumeroTitre.ToString("0000000", Globalization.CultureInfo.InvariantCulture))
      End Get
    End Property

    Public ReadOnly Property DateTitre As DateOnly
      Get
        Return _DateTitre
      End Get
    End Property

    Public ReadOnly Property DateValeur As DateOnly
      Get
        Return _DateValeur
      End Get
    End Property

    Public ReadOnly Property Annule As Boolean
      Get
        Return _Annule
      End Get
    End Property

#End Region

  End Class

  ''' <summary>Factures, avec l'état de compte de chaque organisme.</summary>
  <Serializable()>
  Public Class FactureCollection
    Inherits BaseDataEntityCollection(Of Facture)

    Protected Sub New()
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    Public Shared Function NewInstance() As FactureCollection
      Return New FactureCollection()
    End Function

    ''' <summary>Les factures des cotisations d'un type, par numéro d'ordre.</summary>
    Public Shared Function Load(typCotis As TypeCotisation) As FactureCollection
      ' Delegates to the Friend overload, which runs any stored procedure given to it with the
      ' supplied parameters.
      Return Load("ede.sp_getcol_FAC_FACTURE_TypeCotisation", New SqlParameter("@IdTypeCotisation", typCotis.IdTypeCotisation))
    End Function

    Friend Shared Function Load(procedure As String, ParamArray parameters As SqlParameter()) As FactureCollection
      Dim coll As New FactureCollection()
      ' Loads the whole result table in one call, passing Nothing as the progress handler.
      coll.Fill(NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, procedure, parameters))
      Return coll
    End Function

    ''' <summary>L'état de compte de chaque organisme, les factures annulées omises.</summary>
    Public ReadOnly Property EtatCompte As EtatCompteEleveurDictionary
      Get
        ' Rebuilt from the current items on every read, so each access rescans all invoices and
        ' the result does not follow later changes to the list.
        Dim etats As New EtatCompteEleveurDictionary()
        For Each f As Facture In Me.Where(Function(x) Not x.Annule)
          ' An organisme's entry is created at its first non-cancelled invoice, so organismes
          ' whose invoices are all cancelled are absent from the dictionary.
          If Not etats.ContainsKey(f.CodeOrganisme) Then etats.Add(f.CodeOrganisme, New EtatCompteEleveur())
          etats(f.CodeOrganisme).Ajouter(f)
        Next
        Return etats
      End Get
    End Property

  End Class

  ''' <summary>Nombre et somme TTC des factures payées, impayées et en attente d'un organisme.</summary>
  Public Class EtatCompteEleveur

    Public Property NombreFacturePaye As Integer
    Public Property NombreFactureImpaye As Integer
    Public Property NombreFactureAttente As Integer
    Public Property SommePaye As Decimal
    Public Property SommeImpaye As Decimal
    Public Property SommeAttente As Decimal

    Public ReadOnly Property NombreFactureTotal As Integer
      Get
        ' Each Ajouter call increments exactly one of the three counts, so this total equals the
        ' number of invoices added.
        Return NombreFacturePaye + NombreFactureImpaye + NombreFactureAttente
      End Get
    End Property

    Public ReadOnly Property SommeTotal As Decimal
      Get
        Return SommePaye + SommeImpaye + SommeAttente
      End Get
    End Property

    Friend Sub Ajouter(f As Facture)
      ' Only the codes P and A get their own buckets, and any other or empty code is counted as
      ' unpaid. For example, invoices P 120, A 30 and I 50 TTC give one invoice per bucket and
      ' SommeTotal 200.
      Select Case f.CodeStatut
        Case "P"
          NombreFacturePaye += 1
          SommePaye += f.MontantTotal
        Case "A"
          NombreFactureAttente += 1
          SommeAttente += f.MontantTotal
        Case Else
          NombreFactureImpaye += 1
          SommeImpaye += f.MontantTotal
      End Select
    End Sub

  End Class

  ''' <summary>État de compte par code d'organisme.</summary>
  Public Class EtatCompteEleveurDictionary
    Inherits Dictionary(Of String, EtatCompteEleveur)
  End Class

End Namespace
