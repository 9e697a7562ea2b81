Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>Adresse à laquelle la facture d'une cotisation est envoyée.</summary>
  Public Enum CotisTypeAdresseFact As Integer
    ''' <summary>Adresse du cheptel.</summary>
    AdresseCheptel = 0
    ''' <summary>Adresse de courrier du cheptel.</summary>
    AdresseCourrier = 1
  End Enum

  ''' <summary>
  ''' Type de cotisation d'une campagne : espèce, mode de sélection des cheptels, organisme,
  ''' prestation facturée, articles, limites et options de facturation.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class TypeCotisation

#Region " Constructeur "

    ''' <summary>
    ''' Builds the whole type from a single row returned by either Load overload. Every column read
    ''' without an IsNull test must be present and non-null, or its conversion throws. The
    ''' constructor also runs the article query, so each instance costs two database calls.
    ''' </summary>
    Private Sub New(dRow As DataRow)
      IdTypeCotisation = CInt(dRow("IdTypeCotisation"))
      Campagne = New Annee(CInt(dRow("CdAnnee")))
      CodeEspece = dRow("CdEspece").ToString
      Espece = New BaseRefDivers(CodeEspece, dRow("LibEspece").ToString)
      CodeModeSelection = dRow("CdModeSelection").ToString
      ModeSelection = New BaseRefDivers(CodeModeSelection, dRow("LibModeSelection").ToString)
      CodeOrganisme = dRow("CdOrganisme").ToString
      Code = dRow("CdTypeCotisation").ToString
      Libelle = dRow("LibTypeCotisation").ToString
      ' The Prestation is built from the same row, reading IdPrestation, LibPrestation and
      ' TauxRemisePrelAuto. A null IdPrestation leaves the property Nothing, so callers must test
      ' it before reading the discount rate.
      If Not dRow.IsNull("IdPrestation") Then Prestation = New Prestation(dRow)
      ' The stored integer is cast to the enum without a range check. 0 and 1 map to the two
      ' members, while a value such as 2 gives an undefined CotisTypeAdresseFact instead of an
      ' error.
      TypeAdresseFacturation = CType(CInt(dRow("TypeAdresseFact")), CotisTypeAdresseFact)
      HasLimiteNombreBovins = CBool(dRow("HasLimiteNbBovins"))
      MinimumNombreBovins = CDec(dRow("MinNbBovins"))
      MaximumNombreBovins = CDec(dRow("MaxNbBovins"))
      NombreBovinsArrondi = CBool(dRow("NbBovinsArrondi"))
      TauxMinRemiseNotifElectronique = CDec(dRow("TauxMinRemiseNotifElec"))
      ' A null column leaves the property at the default Date (1 January of year 1), which callers
      ' cannot tell from a stored value.
      If Not dRow.IsNull("DtRechercheActifOC") Then DateRechercheActifOC = CDate(dRow("DtRechercheActifOC"))
      ForcerDateValeur = CBool(dRow("ForcerDtValeur"))
      DateValeurForcee = DateOnlyHelper.FromDB(dRow, "DtValeurForcee")
      AvecFactBouclesNaisBovin = CBool(dRow("AvecFactBouclesNaisBovin"))
      AvecFactBouclesN98 = CBool(dRow("AvecFactBouclesN98"))
      AvecFactBouclesN10 = CBool(dRow("AvecFactBouclesN10"))
      AvecFactBouclesR2 = CBool(dRow("AvecFactBouclesR2"))
      AvecFactBouclesR2Elec = CBool(dRow("AvecFactBouclesR2Elec"))
      AvecFactBouclesR2Conv = CBool(dRow("AvecFactBouclesR2Conv"))
      AvecForfaitElevageVolaille = CBool(dRow("AvecForfaitElevageVolaille"))
      AvecDetailVolaille = CBool(dRow("AvecDetailVolaille"))
      AvecCaisseCoupDurVolaille = CBool(dRow("AvecCaisseCoupDurVolaille"))
      MontantCvoForfaitHT = CDec(dRow("MontantCvoForfaitHT"))
      ' Loaded last, once IdTypeCotisation is set, because TypeCotisationArticleCollection.Load
      ' queries by the id of the instance passed in. Moved before the id assignment, it would
      ' query with id 0.
      Articles = TypeCotisationArticleCollection.Load(Me)
    End Sub

#End Region

#Region " Propriétés "

    Public ReadOnly Property IdTypeCotisation As Integer
    Public ReadOnly Property Campagne As Annee
    Public ReadOnly Property CodeEspece As String
    Public ReadOnly Property Espece As BaseRefDivers
    Public ReadOnly Property CodeModeSelection As String
    Public ReadOnly Property ModeSelection As BaseRefDivers
    Public ReadOnly Property CodeOrganisme As String
    Public ReadOnly Property Code As String
    Public ReadOnly Property Libelle As String
    Public ReadOnly Property Prestation As Prestation
    Public ReadOnly Property Articles As TypeCotisationArticleCollection
    Public ReadOnly Property TypeAdresseFacturation As CotisTypeAdresseFact
    Public ReadOnly Property HasLimiteNombreBovins As Boolean
    Public ReadOnly Property MinimumNombreBovins As Decimal
    Public ReadOnly Property MaximumNombreBovins As Decimal
    ''' <summary>Le nombre de bovins facturé est arrondi à l'unité.</summary>
    Public ReadOnly Property NombreBovinsArrondi As Boolean
    ''' <summary>Pourcentage de mouvements électroniques à partir duquel la remise s'applique.</summary>
    Public ReadOnly Property TauxMinRemiseNotifElectronique As Decimal
    ''' <summary>Date à laquelle les cheptels ovins/caprins doivent être actifs.</summary>
    Public ReadOnly Property DateRechercheActifOC As Date
    Public ReadOnly Property ForcerDateValeur As Boolean
    Public ReadOnly Property DateValeurForcee As DateOnly
    Public ReadOnly Property AvecFactBouclesNaisBovin As Boolean
    Public ReadOnly Property AvecFactBouclesN98 As Boolean
    Public ReadOnly Property AvecFactBouclesN10 As Boolean
    Public ReadOnly Property AvecFactBouclesR2 As Boolean
    Public ReadOnly Property AvecFactBouclesR2Elec As Boolean
    Public ReadOnly Property AvecFactBouclesR2Conv As Boolean
    Public ReadOnly Property AvecForfaitElevageVolaille As Boolean
    Public ReadOnly Property AvecDetailVolaille As Boolean
    Public ReadOnly Property AvecCaisseCoupDurVolaille As Boolean
    ''' <summary>Montant HT du forfait de CVO.</summary>
    Public ReadOnly Property MontantCvoForfaitHT As Decimal

    ''' <summary>
    ''' Read from Campagne on each access. The constructor always assigns Campagne, so an instance
    ''' built by Load never meets Nothing here.
    ''' </summary>
    Public ReadOnly Property LibelleCampagne As String
      Get
        Return Campagne.Notation4Chiffres
      End Get
    End Property

    ''' <summary>
    ''' Cache for the Organisme property. The constructor stores only CodeOrganisme, so the
    ''' organisme query runs on the first read rather than during Load.
    ''' </summary>
    Private _Organisme As Organisme

    Public ReadOnly Property Organisme As Organisme
      Get
        ' When Organisme.Load finds no row for the code, it returns Nothing. The cache then stays
        ' empty, and every later read queries the database again and returns Nothing.
        If _Organisme Is Nothing Then _Organisme = Organisme.Load(CodeOrganisme)
        Return _Organisme
      End Get
    End Property

#End Region

#Region " Chargement "

    ''' <summary>Le type de cotisation d'une campagne, d'une espèce, d'un organisme, d'un département et d'un code ; Nothing s'il n'existe pas.</summary>
    Public Shared Function Load(campagne As Annee, espece As String, organisme As String, dept As Departement, code As String) As TypeCotisation
      ' Looks up by campaign year, species code, organisme code, the department passed as its
      ' integer value, and type code. A missing row gives Nothing and no object is built. A found
      ' row goes through the same constructor as the id overload, articles included.
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COT_TYPE_COTISATION",
          New SqlParameter("@CdAnnee", campagne.AnneeNumber),
          New SqlParameter("@CdEspece", espece),
          New SqlParameter("@CdOrganisme", organisme),
          New SqlParameter("@CdDepartement", CInt(dept)),
          New SqlParameter("@CdTypeCotisation", code))
      Return If(dRow Is Nothing, Nothing, New TypeCotisation(dRow))
    End Function

    ''' <summary>Le type de cotisation d'identifiant donné ; Nothing s'il n'existe pas.</summary>
    Public Shared Function Load(idTypeCotisation As Integer) As TypeCotisation
      ' Same row shape as the keyed lookup, so both overloads yield identical objects for the same
      ' type.
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COT_TYPE_COTISATION_Id",
          New SqlParameter("@IdTypeCotisation", idTypeCotisation))
      Return If(dRow Is Nothing, Nothing, New TypeCotisation(dRow))
    End Function

#End Region

  End Class

End Namespace
