Imports Lordaren.Elevage.Objets
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Arsoe.Statistiques
Imports Lordaren.Elevage.Objets.Gds
Imports Lordaren.Elevage.Objets.GestionCheptel
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Extractions
Imports Lordaren.InterServices.Objets
Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Domain.Entities
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports GallaTor.Extensions
Imports GallaTor.TimeDateHelpers

Namespace Facturation.Process.Extractions
  '''<summary>
  '''  Permet d'extraire les nouvelles cotisations d'un type donn�
  '''</summary>
  Public NotInheritable Class CotisationAnnuelleExtractor
    Inherits BaseExtractCotisation

#Region " RegionattribDeclare "
    ''' <summary>
    ''' NonDefini is the field's default value and is rejected before any extraction.
    ''' </summary>
    Private Enum ModeTraitement As Integer
      NonDefini = 0
      Masse = 1
      Individuel = 2
    End Enum

    ''' <summary>
    ''' Value type returned by each extraction. A fresh variable starts with no collection, a count
    ''' of zero and no error.
    ''' </summary>
    Private Structure ResultatExtraction
      Dim Cotisations As CotisationCollection
      Dim NbNewCotisation As Integer
      Dim ErrorOccured As Boolean
    End Structure

#End Region

#Region " Region PropDeclare "

    Private _Mode As ModeTraitement
    Private _TypeCotisation As TypeCotisation
    Private _AnneeReference As GallaTor.Objets.References.Annee
    Private _NbMaxElev As Integer
    Private _AdhHcp As Boolean
    Private _AdhCpl As Boolean
    Private _AdhCpv As Boolean
    Private _AdhCplv As Boolean
    Private _DepartementSelect As String
    Private _Cheptel As Cheptel
    Private _AllowDoublon As Boolean

#End Region

#Region " RegionPublicClassesetFunct "

    Private Sub InitializeParametres(ByVal typCot As TypeCotisation, ByVal chept As Cheptel, ByVal allowDoublon As Boolean, ByVal dept As String, ByVal nbMaxElev As Integer, ByVal adhHcp As Boolean, ByVal adhCpl As Boolean, ByVal adhCpv As Boolean, ByVal adhCplv As Boolean)
      _TypeCotisation = typCot
      ' The reference year is the campaign minus one: campaign 2024 reads 2023 data. It is Nothing
      ' when the type is missing, so the check below reports it instead of throwing.
      _AnneeReference = If(typCot Is Nothing, Nothing, typCot.Campagne - 1)
      _Cheptel = chept
      _AllowDoublon = allowDoublon
      _NbMaxElev = nbMaxElev
      _DepartementSelect = dept
      _AdhHcp = adhHcp
      _AdhCpl = adhCpl
      _AdhCpv = adhCpv
      _AdhCplv = adhCplv
    End Sub

#Region " Verification "

    Public Property VerifGetNombreOk As Boolean
    Public Property VerifGetNombreDifCalc As Boolean
    Public Property VerifGetInactifDateJour As Boolean

#End Region

    '''<summary>
    '''   Extrait les cotisations sur la base d'un cheptel individuel
    '''</summary>
    '''<param name="typCot">Type de cotisation � extraire</param>
    '''<param name="chept">Num�ro du cheptel � extraire</param>
    '''<param name="allowDoublon">Autorise l'extraction d'une cotisation en "doublon" avec un num�ro de cheptel d�j� factur�</param>
    Public Function ExtraireCotisations(typCot As TypeCotisation, chept As Cheptel, allowDoublon As Boolean) As CotisationCollection
      ' Mode is set first because the internal method rejects NonDefini. Individual mode allows
      ' all four categories and a limit of one levy.
      _Mode = ModeTraitement.Individuel
      Return InternalExtraireCotisations(typCot, chept, allowDoublon, String.Empty, 1, True, True, True, True)
    End Function

    '''<summary>
    '''   Extrait les cotisations sur la base d'un d�partement, d'un nombre maximum et de cotisants identifi�s
    '''</summary>
    '''<param name="typCot">Type de cotisation � extraire</param>
    '''<param name="dept">D�partement � extraire</param>
    '''<param name="nbMaxElev">Nombre maximum d'�leveur � traiter (0:illimit�)</param>
    '''<param name="adhHcp">Adh�rent Herdbook caprin potentiel</param>
    '''<param name="adhCpl">Adh�rent Control Performance Laiti�re</param>
    '''<param name="adhCpv">Adh�rent Cotisation Performance Viande</param>
    '''<param name="adhCplv">Adh�rent Cotisation Performance Lait Viande</param>
    Public Function ExtraireCotisations(typCot As TypeCotisation, dept As String, nbMaxElev As Integer,
                                        adhHcp As Boolean, adhCpl As Boolean, adhCpv As Boolean, adhCplv As Boolean) As CotisationCollection
      ' Mass mode has no herd and never allows duplicates.
      _Mode = ModeTraitement.Masse
      Return InternalExtraireCotisations(typCot, Nothing, False, dept, nbMaxElev, adhHcp, adhCpl, adhCpv, adhCplv)
    End Function

    ''' <summary>
    ''' Shared path for both modes. Every failed check, a cancellation or an extraction error
    ''' returns Nothing, so callers must handle Nothing.
    ''' </summary>
    Private Function InternalExtraireCotisations(typCot As TypeCotisation, chept As Cheptel, allowDoublon As Boolean, dept As String, nbMaxElev As Integer,
                                                 adhHcp As Boolean, adhCpl As Boolean, adhCpv As Boolean, adhCplv As Boolean) As CotisationCollection

      Dim resExtract As ResultatExtraction
      ' The parameters are stored before validation because every check and extraction method
      ' reads the fields.
      InitializeParametres(typCot, chept, allowDoublon, dept, nbMaxElev, adhHcp, adhCpl, adhCpv, adhCplv)

      ' The public overloads set the mode before calling. A NonDefini mode means this method was
      ' reached without them.
      If _Mode = ModeTraitement.NonDefini Then
        UserMessage.MessageCritical("Param�tre manquant !", "Le mode du traitement d'extraction n'est pas d�fini !")
        Return Nothing
      End If

      'on v�rif tout de suite que l'on dispose bien d'un type de cotis
      If _TypeCotisation Is Nothing Then
        UserMessage.MessageCritical("Param�tre manquant !", "Le type de cotisation n'a pas �t� renseign� !")
        Return Nothing
      End If

      'et bien d'un cheptel
      If _Cheptel Is Nothing And _Mode = ModeTraitement.Individuel Then
        UserMessage.MessageCritical("Param�tre manquant !", "Le cheptel � traiter n'a pas d�fini !")
        Return Nothing
      End If

      'v�rif pour cotisation BO que l'on a bien au moins une cat�gorie de cheptel BO
      If _TypeCotisation.CodeEspece = "BO" Then
        ' Individual mode passes True for all four categories, so only mass mode can fail here.
        If _AdhHcp = False And _AdhCpl = False And _AdhCpv = False And _AdhCplv = False Then
          UserMessage.MessageCritical("Param�tre manquant !", "Aucune cat�gorie d'�leveurs � extraire n'a �t� s�lectionn� !")
          Return Nothing
        End If
      Else
        'autres esp�ces : inutile de d�finir la cat
        _AdhHcp = False
        _AdhCpl = False
        _AdhCpv = False
        _AdhCplv = False
      End If

      'v�rification que l'on dispose bien de tous les �l�ments rattach�s
      If _TypeCotisation.Prestation Is Nothing Then
        UserMessage.MessageCritical("Erreur d'initialisation !", "La prestation rattach�e � ce type de cotisation n'a pas p� �tre charg�e correctement !")
        Return Nothing
      End If

      If _TypeCotisation.Campagne Is Nothing Then
        UserMessage.MessageCritical("Erreur d'initialisation !", "La campagne rattach�e � ce type de cotisation n'a pas p� �tre charg�e correctement !")
        Return Nothing
      End If

      If String.IsNullOrEmpty(_DepartementSelect) And _Mode = ModeTraitement.Masse Then
        UserMessage.MessageCritical("Erreur d'initialisation !", "Le d�partement s�lectionn�e pour ce traitement n'a pas p� �tre charg� correctement !")
        Return Nothing
      End If

      If String.IsNullOrEmpty(_TypeCotisation.CodeModeSelection) Then
        UserMessage.MessageCritical("Erreur d'initialisation !", "Le mode de s�lection rattach� � ce type de cotisation n'a pas p� �tre charg� correctement !")
        Return Nothing
      End If

      ' The "LB" mode is refused for bovine campaigns after 2008.
      If (_TypeCotisation.CodeEspece = "BO") And (_TypeCotisation.CodeModeSelection = "LB") And (_TypeCotisation.Campagne > 2008) Then
        UserMessage.MessageCritical("Erreur d'initialisation !", "Le mode de s�lection <Effectif livre des bovins> ne doit plus �tre utilis� apr�s la campagne 2008 car il ne tient pas compte de toutes les autres �volutions tarifaires r�alis�es depuis 2008 !")
        Return Nothing
      End If

      ' The extraction loops iterate over these articles, so an empty list would produce levies
      ' with no article handled.
      If _TypeCotisation.Articles Is Nothing OrElse _TypeCotisation.Articles.Count = 0 Then
        UserMessage.MessageCritical("Erreur d'initialisation !", "Les articles rattach�es � ce type de cotisation n'ont pas p� �tre charg�s correctement !")
        Return Nothing
      End If

      'demande de confirmation de traitement
      If UserMessage.MessageQuestion(MessageQuestionType.YesNo, "ATTENTION !", "Le traitement d'extraction peut durer quelques minutes, voulez-vous continuer ?") = UserMessageResponse.No Then
        UserMessage.MessageInformation("Traitement annul�", "Le traitement d'extraction a �t� annul�.")
        Return Nothing
      End If

      ParentCursorSetHourglass()
      ParentStatusSetInfo(FormIcons.Import, "Recherche et extraction de nouvelles cotisations ...")

      'identification du type de calcul � r�aliser
      Dim typCalcul As String
      ' The key joins the species code and the selection mode with the same separator character as
      ' the Case labels below. Both sides must use it.
      typCalcul = _TypeCotisation.CodeEspece & "�" & _TypeCotisation.CodeModeSelection
      Select Case typCalcul
        Case "BO�LB"
          'cotisation bovine bas�e sur le livre des bovins
          resExtract = ExtractFromLivreBovin()
        Case "BO�SQ"
          'cotisation bovine bas�e sur le suivi qualit� APCA
          resExtract = ExtractFromSuiviAPCA()
        Case "OC�DTOC"
          'cotisation ovine/caprine bas�e sur le dernier recensement annuel
          resExtract = ExtractFromDernierRecensementOC()
        Case "VO�LIAV"
          'cotisation volaille bas�e sur la liste des mises en places d'Alsace volaille
          resExtract = ExtractFromListeAlsaceVolaille()

          '***************************************************
          ' ERREUR GRAVE
          '***************************************************
        Case Else
          ' The message shows the selection mode's ValRef, not its code.
          UserMessage.MessageCritical("Erreur d'initialisation !", "Aucune proc�dure d'extration n'est d�finie pour l'esp�ce <{0}> et le mode de s�lection <{1}> !",
              _TypeCotisation.CodeEspece,
              _TypeCotisation.ModeSelection.ValRef)
          ' The error flag makes the check below return Nothing.
          resExtract.ErrorOccured = True
          resExtract.Cotisations = Nothing
      End Select

      'r�sultat d'extraction
      ParentResetAllStatusInfo()
      ParentCursorSetDefaut()

      ' On error, the extraction method has skipped its save, so nothing of the batch is stored.
      If resExtract.ErrorOccured Then
        UserMessage.MessageCritical("Fin de l'extraction", "L'op�ration d'extraction a g�n�r� une erreur. Cette op�ration a par cons�quent �t� annul�e.")
        Return Nothing
      End If

      UserMessage.MessageInformation("Fin de l'extraction", "L'op�ration est termin�e et elle a permis d'extraire {0} nouvelle(s) cotisation(s).",
          resExtract.NbNewCotisation)
      Return resExtract.Cotisations

    End Function

    ''' <summary>
    ''' Builds the herd number filter. Individual mode returns the exact number, so chep must be
    ''' set, which the caller checks. Mass mode returns a prefix ending in %.
    ''' </summary>
    Private Function DetermineFiltreCheptel(chep As Cheptel, dept As String) As String
      Select Case _Mode
        Case ModeTraitement.Individuel
          Return chep.NumeroCheptel.Numero
        Case ModeTraitement.Masse
          If dept = "67" Then
            Return "67%"
          ElseIf dept = "68" Then
            Return "68%"
          ElseIf dept = "AL" Then
            ' "AL" yields "6%", which matches every number starting with 6, not only 67 and 68.
            Return "6%"
          Else
            ' An unknown department code selects every herd.
            Return "%"
          End If
        Case ModeTraitement.NonDefini
          Return "%"
        Case Else
          Return "%"
      End Select
    End Function

#Region " Region Extractions "

    ''' <summary>
    ''' Herd book levies. For each new herd, stops at the limit, skips missing editions, zero or
    ''' out-of-range counts, builds the levy, sets each article, then saves the batch once.
    ''' </summary>
    Private Function ExtractFromLivreBovin() As ResultatExtraction
      'Identification de toutes les cotisations bovines bas�es sur le livre des bovins pour le type de cotis donn�
      'et enregistrement des cotisations 

      Dim nbCotis As Integer
      Dim calcUBE As CalculUbe
      Dim edtLB As HistoArsoeEdit
      Dim dtStat As StatTypeNotif
      Dim cheptIdsProcessed As HashSet(Of IdentifiantCheptel)
      Dim cheptActif As Boolean
      Dim cotis As Cotisation
      Dim stockBoucleN98 As BoucleNaissBovinCollection
      Dim cotCollect As CotisationCollection
      Dim extractCollect As CotisationAnnuelleCollection
      Dim complElRef As TypeComplementCheptel
      Dim filtreCheptel As String
      Dim resExtract As ResultatExtraction

      ParentStatusSetInfo(FormIcons.Loupe, "Recherche des cotisations en cours ...")
      cotCollect = CotisationCollection.NewInstance()

      'filtrage chept si besoin (mode individuel ou filtre d�partemental)
      filtreCheptel = DetermineFiltreCheptel(_Cheptel, _DepartementSelect)

      'chargement des cheptels bovins devant �tre factur�s
      extractCollect = CotisationAnnuelleCollection.LoadBovin(_TypeCotisation, filtreCheptel, _AllowDoublon, _AnneeReference,
                                                               _AdhHcp, _AdhCpl, _AdhCpv, _AdhCplv, AddressOf HandleBaseFormEvents)

      ' Only a warning: an empty result is returned, with no error and nothing saved.
      If extractCollect Is Nothing OrElse extractCollect.Count = 0 Then
        UserMessage.MessageWarning("Aucune �dition trouv�e !", "Aucune �dition de livre des bovins n'a pu �tre trouv�e pour la campagne {0} !", _AnneeReference.Notation4Chiffres)
        resExtract.Cotisations = CotisationCollection.NewInstance()
        Return resExtract
      End If

      'Lancement d'une boucle pour cr�er les cotisations d�crites dans la collection
      nbCotis = 0
      ' The bar's maximum is the row count, duplicates included, because nbCotis advances on every
      ' row, even skipped ones.
      OnParentRequireProgressBarInitialize(New ProgressBarInitializeEventArgs(extractCollect.Count))
      ' The loaded collection can hold the same herd more than once. Only its first row can
      ' produce a levy.
      cheptIdsProcessed = New HashSet(Of IdentifiantCheptel)

      'pour actualisation
      complElRef = TypeComplementCheptel.Load("FAIP_VXBOU", "CRAEL")

      For Each chept As Cheptel In extractCollect
        nbCotis = nbCotis + 1

        'affichage progression
        ParentStatusSetInfo(FormIcons.Processing, "Traitement du cheptel <{0}> en cours ...".ToFormat(chept.FormattedNumeroTiers))
        ParentProgressBarSetValue(nbCotis)

        'Positionnement sur le cheptel en cours
        If cheptIdsProcessed.Contains(chept.NumeroCheptel) = False Then
          ' The herd is marked as processed before any check. A herd skipped on its first row is
          ' therefore never retried on a later row of the same collection.
          cheptIdsProcessed.Add(chept.NumeroCheptel)

          'on traite le cas particulier des abonn�s notif �lec "actifs mais non actualis�"
          cheptActif = (complElRef.IsComplementActif(chept, DateOnlyHelper.Now))

          'contr�le du nombre max d'�leveurs � traiter
          'Ajout 08/07/2010 : bien s�r, on doit sortir de la boucle d�s que l'on a atteint le nb d'�leveur � facturer
          If _NbMaxElev <> 0 And resExtract.NbNewCotisation = _NbMaxElev Then Exit For

          'recherche de la derni�re �dition de livre bovin
          edtLB = chept.EditionsArsoe.GetLastEditionLivreBovin(_AnneeReference, False)
          If edtLB Is Nothing Then
            'Modif du 01/03/2010 : EXPROD17768� pour l'ann�e 2009, il peut m�me ne pas y avoir d'�dition du LB ...
            UserMessage.MessageWarning("ATTENTION !", "Impossible de r�cup�rer la derni�re �dition de livre des bovins de la campagne {0} pour le cheptel {1}." &
                                                      Environment.NewLine &
                                                      "L'extraction de ce cheptel est ignor�e !", _AnneeReference.Notation4Chiffres, chept.FormattedNumeroTiers)
            Continue For
          End If

          'on n'extrait la cotisation que si des bovins ont bien �t� renseign�s
          'Modif 16/04/2012 :  L'absence d'�dition a d�j� �t� trait�e plus haut, donc si le nombre de bovin est � 0 c'est que la cheptel n'avait rien � faire sur cette campagne.
          If edtLB.NombreBovinsValide = 0 Then Continue For

          'Si limite d'int�rvalle, on v�rifie que le nombre de bovins y appartient
          If _TypeCotisation.HasLimiteNombreBovins Then
            ' The bounds are inclusive. With a minimum of 10 and a maximum of 50, herds with 10 or
            ' 50 valid cattle are kept, while 9 and 51 are skipped.
            If New Decimal(edtLB.NombreBovinsValide) < _TypeCotisation.MinimumNombreBovins OrElse
               New Decimal(edtLB.NombreBovinsValide) > _TypeCotisation.MaximumNombreBovins Then
              'ne correspond pas, donc on n'extrait pas la cotisation
              Continue For
            End If
          End If

          'on r�cup�re les statistiques de notification
          dtStat = StatTypeNotif.Load(chept, _AnneeReference)

          'on r�cup�re les boucles n98 command�es sur l'ann�e pour l'�tablissement bovin en cours
          stockBoucleN98 = BoucleNaissBovinCollection.Load(chept, DateOnly.FromDateTime(_AnneeReference.PremierJour), DateOnly.FromDateTime(_AnneeReference.DernierJour))

          'on r�cup�re l'UBE 
          calcUBE = CalculUbe.Load(chept, _AnneeReference)

          'Cotisation cr��e � partir de ces �ditions
          cotis = CreateCotisation(_TypeCotisation, chept, "LB", edtLB, dtStat, stockBoucleN98, calcUBE)
          cotis.RegenererArticles()

          'on traite les remises : uniquement sur les remisables lorsque l'on est en prel auto !
          For Each typArt As TypeCotisationArticle In _TypeCotisation.Articles
            Dim artRec As CotisationArticle = cotis.ArticlesTous(typArt.CodeModeDecompte)
            ' The service's automatic debit discount rate is copied only for discountable articles
            ' on invoice type "P". Other articles keep their rate.
            If artRec.TarifArticle.Remisable And cotis.TypeFacture = "P" Then
              artRec.TauxRemise = cotis.Prestation.TauxRemisePrelAuto
            End If

            Select Case typArt.CodeModeDecompte
              Case "LB"
                'pour cotisation livre bovin, article LB
                artRec.NombreElement = New Decimal(edtLB.NombreBovinsValide)
                artRec.Selectionne = Not cheptActif

              Case "LBHC"
                'article LB s�lectionn� uniquement pour les cheptels hors CPL et si leur statut notif �lec le demande
                artRec.NombreElement = New Decimal(edtLB.NombreBovinsValide)
                ' Category prefixes are compared ordinally and case-sensitively.
                artRec.Selectionne = (Not chept.CategorieCheptelBovin.StartsWith("CPL", StringComparison.Ordinal)) And Not cheptActif

              Case "LBCL"
                'article LB s�lectionn� uniquement pour les cheptels hors CPL et si leur statut notif �lec le demande
                artRec.NombreElement = New Decimal(edtLB.NombreBovinsValide)
                ' Not binds tighter than And, so this gives the same result as LBHC.
                artRec.Selectionne = Not chept.CategorieCheptelBovin.StartsWith("CPL", StringComparison.Ordinal) And Not cheptActif

              ' Selected even when the notification status is active.
              Case "LBAS", "LBFD", "LBGD", "LBCS"
                'pour cotis HCP et BN, article LB forc�ment s�lectionn�
                artRec.NombreElement = New Decimal(edtLB.NombreBovinsValide)
                artRec.Selectionne = True

              Case "FIAS", "FIFD", "FIGD", "FICS", "FIED", "FIXE", "FIIP"
                'pour cotis BN, article divers forc�ment s�lectionn� avec qt� fixe
                artRec.NombreElement = typArt.QuantiteFixe
                artRec.Selectionne = True

              Case "LBRE"
                'article conditionn� par le taux de mouvements �lectroniques et si leur statut notif �lec le demande
                artRec.NombreElement = New Decimal(edtLB.NombreBovinsValide)
                ' The rate is scaled by 100 before it is compared with the percentage threshold. A
                ' rate of 0.82 gives 82, which passes a threshold of 80.
                artRec.Selectionne = cotis.TauxMouvementElectronique * 100 >= _TypeCotisation.TauxMinRemiseNotifElectronique AndAlso Not cheptActif

              Case "REBO"
                'pour cotis remboursement boucles
                artRec.NombreElement = cotis.NombreRemboursementN98
                artRec.Selectionne = cotis.NombreRemboursementN98 > 0

              Case "CVOB"
                'pour une cot bo bas�e sur le LB, tjs de type UBE
                artRec.NombreElement = cotis.UbeTotalBovins
                artRec.Selectionne = cotis.UbeTotalBovins > 0

              Case Else
                ' An unhandled counting mode aborts the whole batch before the save, so none of
                ' the levies built earlier are written.
                UserMessage.MessageCritical("Erreur  !", "Le mode de d�compte <{0}> n'est pas g�r� pour la Cotisation Bovine bas�e sur le livre des bovins.", typArt.CodeModeDecompte)
                'une erreur d'initialisation � ce niveau => arr�t imm�diat
                GoTo ErrorEnd
            End Select

            'pour articles facultatifs non activ�s par d�faut, on ne les proposera pas par d�faut
            If typArt.Facultatif AndAlso Not typArt.FacultatifActiveDefaut AndAlso artRec.Selectionne Then
              artRec.Selectionne = False
            End If
          Next typArt

          'ajout de la nouvelle cotisation calcul�e � la collection
          resExtract.NbNewCotisation += 1
          cotCollect.Add(cotis)
        End If

      Next chept

      ParentProgressBarReset()
      ParentStatusClearInfo()

      'Demande d'enregistrement des cotisations dans la base de donn�es 
      If cotCollect.Count > 0 Then
        ParentStatusSetInfo(FormIcons.Disquette, "Enregistrement des cotisations dans la base de donn�e en cours ...")
        ' All levies of the batch are saved in one call at the end. Nothing is written while the
        ' loop runs.
        cotCollect.SaveToDatabase()
        ParentStatusClearInfo()
      End If

      'fin normale
      resExtract.Cotisations = cotCollect
      resExtract.ErrorOccured = False
      Return resExtract

      'fin avec erreur
ErrorEnd:
      resExtract.Cotisations = CotisationCollection.NewInstance()
      resExtract.ErrorOccured = True
      Return resExtract
    End Function

    ''' <summary>
    ''' Quality monitoring levies. The monitoring entries and tag counts are loaded once for all
    ''' herds before the loop, keyed by herd number.
    ''' </summary>
    Private Function ExtractFromSuiviAPCA() As ResultatExtraction
      'Identification de toutes les cotisations bovines bas�es sur le dernier suivi qualit� APCA pour le type de cotis donn�
      'et enregistrement des cotisations
      Const critereAPCA As String = "TBE003"

      Dim calcUBE As CalculUbe
      Dim periodeAPCA As SuiviApca
      Dim periodeDebut As DateOnly
      Dim periodeFin As DateOnly
      Dim statNotif As StatTypeNotif
      Dim cheptIdsProcessed As HashSet(Of IdentifiantCheptel)
      Dim nbCotis As Integer
      Dim cotis As Cotisation
      Dim cotCollect As CotisationCollection
      Dim extractCollect As CotisationAnnuelleCollection
      Dim listAPCA As Dictionary(Of String, SuiviApca)
      Dim filtreCheptel As String
      Dim resExtract As ResultatExtraction
      Dim cptClassique As String
      Dim cptNotifElectronique As String

      ParentStatusSetInfo(FormIcons.Loupe, "Recherche des cotisations en cours ...")
      cotCollect = CotisationCollection.NewInstance()

      'filtrage chept si besoin (mode individuel ou filtre d�partemental)
      filtreCheptel = DetermineFiltreCheptel(_Cheptel, _DepartementSelect)

      'chargement des cheptels bovins devant �tre factur�s sur ce suivi
      extractCollect = CotisationAnnuelleCollection.LoadBovin(_TypeCotisation, filtreCheptel, _AllowDoublon, _AnneeReference,
                                                               _AdhHcp, _AdhCpl, _AdhCpv, _AdhCplv, AddressOf HandleBaseFormEvents)

      If extractCollect Is Nothing OrElse extractCollect.Count = 0 Then
        UserMessage.MessageWarning("Aucun suivi qualit� trouv�e !", "Aucun calcul de suivi qualit� non trait� n'a �t� trouv� pour l'ann�e civile {0} dans le cadre cette cotisation !", _AnneeReference.Notation4Chiffres)
        resExtract.Cotisations = CotisationCollection.NewInstance()
        Return resExtract
      End If

      nbCotis = 0
      OnParentRequireProgressBarInitialize(New ProgressBarInitializeEventArgs(extractCollect.Count))

      'On charge les pointages APCA de la p�riode en une fois pour tous les cheptels
      listAPCA = New Dictionary(Of String, SuiviApca)
      ' The period is the reference year in four digits followed by "12", giving "202312" for
      ' reference year 2023. Only the first entry per herd number is kept, and later ones are
      ' ignored.
      For Each pointAPCA In SuiviApcaCollection.Load(_AnneeReference.Notation4Chiffres & "12", critereAPCA)
        If Not listAPCA.ContainsKey(pointAPCA.NumeroCheptel.Numero) Then
          listAPCA.Add(pointAPCA.NumeroCheptel.Numero, pointAPCA)
        End If
      Next pointAPCA

      periodeDebut = DateOnly.FromDateTime(_AnneeReference.PremierJour)
      periodeFin = DateOnly.FromDateTime(_AnneeReference.DernierJour)

      ' These codes are compared with TypeBoucle in both bilans below, so they must match the
      ' stored type values exactly.
      cptClassique = "4"
      cptNotifElectronique = "8"

      'R�cup�ration des d�comptes des boucles (classiques puis �lectroniques) par cheptel
      Dim newCptBoucles As New Dictionary(Of String, DecompteBoucles)
      ' The conventional bilan feeds N98 (classic type) and R2 conventional (electronic
      ' notification type).
      For Each decptnClassique In BilanBoucleBovinCollection.LoadBilanConv(periodeDebut, periodeFin, Nothing)
        Dim cheptel As String = decptnClassique.NumeroCheptel.Numero
        If Not newCptBoucles.ContainsKey(cheptel) Then
          newCptBoucles.Add(cheptel, New DecompteBoucles)
        End If

        If decptnClassique.TypeBoucle = cptClassique Then
          newCptBoucles(cheptel).NombreN98 += decptnClassique.NombreBoucles
        End If

        If decptnClassique.TypeBoucle = cptNotifElectronique Then
          newCptBoucles(cheptel).NombreR2Conv += decptnClassique.NombreBoucles
        End If

      Next decptnClassique

      ' The electronic bilan is split by HDX or FDX into the N10 counts (classic type) and the R2
      ' counts (electronic notification type). Any other electronic code adds nothing.
      For Each decptnElectronique In BilanBoucleBovinCollection.LoadBilanElec(periodeDebut, periodeFin, Nothing)
        Dim cheptel As String = decptnElectronique.NumeroCheptel.Numero
        If Not newCptBoucles.ContainsKey(cheptel) Then
          newCptBoucles.Add(cheptel, New DecompteBoucles)
        End If

        If decptnElectronique.TypeBoucle = cptClassique Then
          If decptnElectronique.TypeElectronique = "HDX" Then
            newCptBoucles(cheptel).NombreN10Hdx += decptnElectronique.NombreBoucles
          End If
          If decptnElectronique.TypeElectronique = "FDX" Then
            newCptBoucles(cheptel).NombreN10Fdx += decptnElectronique.NombreBoucles
          End If
        End If

        If decptnElectronique.TypeBoucle = cptNotifElectronique Then
          If decptnElectronique.TypeElectronique = "HDX" Then
            newCptBoucles(cheptel).NombreR2Hdx += decptnElectronique.NombreBoucles
          End If
          If decptnElectronique.TypeElectronique = "FDX" Then
            newCptBoucles(cheptel).NombreR2Fdx += decptnElectronique.NombreBoucles
          End If
        End If
      Next decptnElectronique

      cheptIdsProcessed = New HashSet(Of IdentifiantCheptel)
      For Each chept As Cheptel In extractCollect
        nbCotis = nbCotis + 1

        'affichage progression
        ParentStatusSetInfo(FormIcons.Processing, "Traitement du cheptel <{0}> en cours ...".ToFormat(chept.FormattedNumeroTiers))
        ParentProgressBarSetValue(nbCotis)

        'Positionnement sur le cheptel en cours
        If cheptIdsProcessed.Contains(chept.NumeroCheptel) = False Then
          cheptIdsProcessed.Add(chept.NumeroCheptel)

          'contr�le du nombre max d'�leveurs � traiter
          'Ajout 08/07/2010 : bien s�r, on doit sortir de la boucle d�s que l'on a atteint le nb d'�leveur � facturer
          If _NbMaxElev <> 0 And resExtract.NbNewCotisation = _NbMaxElev Then Exit For

          'recherche du suivi qualit� sur la p�riode consid�r�e
          If listAPCA.ContainsKey(chept.NumeroCheptel.Numero) Then
            periodeAPCA = listAPCA(chept.NumeroCheptel.Numero)
          Else
            UserMessage.MessageWarning("ATTENTION !", "Impossible de r�cup�rer le crit�re '" & critereAPCA & "' du suivi qualit� APCA pour la p�riode '{0}12' pour le cheptel {1}." &
                                                    Environment.NewLine &
                                                    "L'extraction de ce cheptel est ignor�e !", _AnneeReference.Notation4Chiffres, chept.FormattedNumeroTiers)
            Continue For
          End If

          'on n'extrait la cotisation que s'il y a un nombre de bovins > 0
          If periodeAPCA.Valeur > 0 Then
            'Si limite d'int�rvalle, on v�rifie que le nombre de bovins y appartient
            If _TypeCotisation.HasLimiteNombreBovins Then
              ' The bounds are inclusive and tested on the raw value, before any rounding of nbOk.
              ' With a minimum of 50, a value of 49.6 is skipped even though the rounded quantity
              ' would be 50.
              If periodeAPCA.Valeur < _TypeCotisation.MinimumNombreBovins OrElse
                 periodeAPCA.Valeur > _TypeCotisation.MaximumNombreBovins Then
                'ne correspond pas, donc on n'extrait pas la cotisation
                Continue For
              End If
            End If

            'on r�cup�re les statistiques de notification
            statNotif = StatTypeNotif.Load(chept, _AnneeReference)

            'R�cup des abonnements Notif �lec 	***
            Dim aboNotElec = AboNotifElecCollection.LoadActif(chept, DateOnly.FromDateTime(_AnneeReference.DernierJour))

            'R�cup des contrats et des veaux CPB 	***
            Dim aboCpb = ContratCpbCollection.LoadActif(chept)
            Dim vxCpb = BovinCollection.LoadVeauxCBP(chept.NumeroCheptel, _AnneeReference)

            'on r�cup�re l'UBE 
            calcUBE = CalculUbe.Load(chept, _AnneeReference)

            ' The ASDA status is read at today's date. With no status, only SQAV is selected,
            ' while SQAJ and SQAX stay unselected.
            Dim asdaStk = CheptelAsda.Load(chept, DateOnlyHelper.Now)

            'R�cup�ration d'information sur les decomptes de type de boucles 	***
            Dim cptrBoucle As DecompteBoucles = Nothing
            If newCptBoucles.ContainsKey(chept.NumeroCheptel.Numero) Then
              cptrBoucle = newCptBoucles(chept.NumeroCheptel.Numero)
            End If

            'Cotisation cr��e � partir de ces �l�ments
            cotis = CreateCotisation(_TypeCotisation, chept, "SQ", periodeAPCA, statNotif, aboNotElec, aboCpb, vxCpb, calcUBE, cptrBoucle)
            cotis.RegenererArticles()

            'on traite les remises : uniquement sur les remisables lorsque l'on est en prel auto !
            For Each typArt As TypeCotisationArticle In _TypeCotisation.Articles
              Dim artRec As CotisationArticle = cotis.ArticlesTous(typArt.CodeModeDecompte)
              If artRec.TarifArticle.Remisable And cotis.TypeFacture = "P" Then
                artRec.TauxRemise = cotis.Prestation.TauxRemisePrelAuto
              End If

              'on teste le nbre de bovins pour v�rif si arrondi est n�cessaire
              Dim nbOk As Decimal = periodeAPCA.Valeur
              If _TypeCotisation.NombreBovinsArrondi Then
                nbOk = nbOk.Arrondi(0)
              End If

              Select Case typArt.CodeModeDecompte
                Case "SQ", "SQAS", "SQFD", "SQGD", "SQCS", "SQC2", "SQFM", "SQCD", "SQGA"
                  'article bas� sur le suivi qualit� forc�ment s�lectionn�
                  artRec.NombreElement = nbOk
                  artRec.Selectionne = True

                ' Green only or no status selects SQAV. Yellow without green selects SQAJ. Green
                ' and yellow together select SQAV and SQAX.
                Case "SQAV" 'on autorise ASDA VERTE et on interdit les JAUNES et BLEU
                  artRec.NombreElement = nbOk
                  artRec.Selectionne = (asdaStk Is Nothing) OrElse asdaStk.AsdaVerte

                Case "SQAJ" 'on interdit ASDA VERTE et on autorise  les JAUNES et BLEU
                  artRec.NombreElement = nbOk
                  artRec.Selectionne = (asdaStk IsNot Nothing) AndAlso (asdaStk.AsdaJaune And (Not asdaStk.AsdaVerte))

                Case "SQAX" 'on autorise uniquement les cheptels � la fois ASDA VERTE et ASDA JAUNE
                  artRec.NombreElement = nbOk
                  artRec.Selectionne = (asdaStk IsNot Nothing) AndAlso (asdaStk.AsdaVerte And asdaStk.AsdaJaune)

                Case "FIAS", "FIFD", "FIGD", "FIED", "FIXE", "FIIP", "FIEB", "FIBG"
                  'pour cotis BO bas�e sur suivi qualit� et divers articles, article forc�ment s�lectionn� avec qt� fixe
                  artRec.NombreElement = typArt.QuantiteFixe
                  artRec.Selectionne = True

                Case "SQRE"
                  'article conditionn� par le taux de mouvements �lectroniques
                  artRec.NombreElement = nbOk
                  ' Same scaling as in the herd book path, but without the notification status
                  ' condition.
                  artRec.Selectionne = cotis.TauxMouvementElectronique * 100 >= _TypeCotisation.TauxMinRemiseNotifElectronique

                Case "CVOB"
                  'CVO bovine si elle d�passe le forfait
                  artRec.NombreElement = cotis.UbeTotalBovins
                  ' The CVOB article and the bovine forfait are exclusive. If the article is
                  ' selected, the forfait flag below is False, and the reverse. For example, with
                  ' a forfait of 30 HT and a CVO total of 45 HT, the article is selected and the
                  ' forfait is not.
                  artRec.Selectionne = cotis.AvecCvoBovins And (cotis.MontantCvoForfaitHT < artRec.CvoTotal.HT)

                  'sinon forfait de CVO
                  cotis.AvecForfaitCvoBovins = Not artRec.Selectionne

                Case "FIBF"
                  'forfait de CVO
                  artRec.NombreElement = typArt.QuantiteFixe
                  ' FIBF is only ever deselected here. When bovine CVO applies, it keeps the
                  ' selection RegenererArticles gave it.
                  If Not cotis.AvecCvoBovins Then
                    artRec.Selectionne = False
                  End If

                Case "FIEL"
                  artRec.NombreElement = typArt.QuantiteFixe
                  artRec.Selectionne = cotis.AvecAbonnementNotifElectronique

                Case "FICP"
                  artRec.NombreElement = typArt.QuantiteFixe
                  artRec.Selectionne = cotis.AvecAbonnementCpb

                Case "BNAI"
                  'boucles de type naissance bovin	***
                  artRec.NombreElement = cotis.NombreBouclesNaissanceBovins
                  artRec.Selectionne = (cotis.NombreBouclesNaissanceBovins <> 0)

                Case "BN98"
                  'MANTIS 17612 BN     																				***
                  artRec.NombreElement = cotis.NombreBouclesN98
                  artRec.Selectionne = (cotis.NombreBouclesN98 <> 0)

                Case "BN10" 'codes BN10, N10 : R2 Hdx / R2 Fdx      ***
                  artRec.NombreElement = cotis.NombreBouclesN10
                  artRec.Selectionne = (cotis.NombreBouclesN10 <> 0)

                Case "N10H"
                  artRec.NombreElement = cotis.NombreBouclesN10Hdx
                  artRec.Selectionne = (cotis.NombreBouclesN10Hdx <> 0)

                Case "N10F"
                  artRec.NombreElement = cotis.NombreBouclesN10Fdx
                  artRec.Selectionne = (cotis.NombreBouclesN10 <> 0)

                Case "BREB"
                  artRec.NombreElement = cotis.NombreBouclesR2
                  artRec.Selectionne = (cotis.NombreBouclesR2 <> 0)

                Case "BR2C"
                  artRec.NombreElement = cotis.NombreBouclesR2Conv
                  artRec.Selectionne = (cotis.NombreBouclesR2Conv <> 0)

                Case "BR2E"
                  artRec.NombreElement = cotis.NombreBouclesR2Elec
                  artRec.Selectionne = (cotis.NombreBouclesR2Elec <> 0)

                Case "R2EH"
                  artRec.NombreElement = cotis.NombreBouclesR2Hdx
                  artRec.Selectionne = (cotis.NombreBouclesR2Elec <> 0)

                Case "R2EF"
                  artRec.NombreElement = cotis.NombreBouclesR2Fdx
                  artRec.Selectionne = (cotis.NombreBouclesR2Elec <> 0)

                Case "SMVT"
                  'prise en compte des mouvements papier si pas d'abonnement notif �lec, ou pas de mvt �lec avec un abonnement ant�rieur � l'ann�e pr�c�dente
                  'MANTIS 14937 Utilisation dtMin 
                  artRec.NombreElement = cotis.NombreMouvementPapier
                  ' This uses the same rule as AvecFactMouvements in CreateCotisation, so the
                  ' article selection and the levy flag agree. Change both together. The year
                  ' comparison is against the first day of the year before the levy's year.
                  artRec.Selectionne = (cotis.NombreMouvementPapier <> 0) And ((cotis.DateMinimumAboNotifBovin = Nothing) Or (cotis.NombreMouvementElectronique = 0 And cotis.DateMinimumAboNotifBovin < DateOnly.FromDateTime((cotis.Annee - 1).PremierJour)))

                Case "VXCP" 'article Veaux CPB sur la facture	***
                  artRec.NombreElement = cotis.NombreVeauxCPB
                  artRec.Selectionne = (cotis.NombreVeauxCPB <> 0) And (cotis.AvecFactVeauxCPB)

                Case Else
                  ' Same abort rule: the jump skips SaveToDatabase for the whole batch.
                  UserMessage.MessageCritical("Erreur  !", "Le mode de d�compte <{0}> n'est pas g�r� pour la Cotisation Bovine bas�e sur le suivi qualit� APCA.", typArt.CodeModeDecompte)
                  'une erreur d'initialisation � ce niveau => arr�t imm�diat
                  GoTo ErrorEnd2

              End Select

              'pour articles facultatifs non activ�s par d�faut, on ne les proposera pas par d�faut
              If typArt.Facultatif AndAlso Not typArt.FacultatifActiveDefaut AndAlso artRec.Selectionne Then
                artRec.Selectionne = False
              End If
            Next typArt

            'ajout de la nouvelle cotisation calcul�e � la collection
            resExtract.NbNewCotisation += 1
            cotCollect.Add(cotis)
          End If
        End If

      Next chept

      ParentProgressBarReset()
      ParentStatusClearInfo()

      'Demande d'enregistrement des cotisations dans la base de donn�es 
      If cotCollect.Count > 0 Then
        ParentStatusSetInfo(FormIcons.Disquette, "Enregistrement des cotisations dans la base de donn�e en cours ...")
        cotCollect.SaveToDatabase()
        ParentStatusClearInfo()
      End If

      'fin normale
      resExtract.Cotisations = cotCollect
      resExtract.ErrorOccured = False
      Return resExtract

      'fin avec erreur
ErrorEnd2:
      resExtract.Cotisations = CotisationCollection.NewInstance()
      resExtract.ErrorOccured = True
      Return resExtract
    End Function

    ''' <summary>
    ''' Ovine and caprine levies from the latest census. Herds are filtered by service status and
    ''' exploitation type, and the census year depends on the organism.
    ''' </summary>
    Private Function ExtractFromDernierRecensementOC() As ResultatExtraction
      'Identification de toutes les cotisations ovines/caprines bas�es sur le dernier recensement annuel pour le type de cotis donn�
      'et enregistrement des cotisations

      Dim recensOC As RecensementOC
      Dim nbCotis As Integer
      Dim cotis As Cotisation
      Dim cotCollect As CotisationCollection
      Dim extractCollect As CotisationAnnuelleCollection
      Dim doccircCollect As DocumentCircOCCollection
      Dim filtreCheptel As String
      Dim resExtract As ResultatExtraction

      ParentStatusSetInfo(FormIcons.Loupe, "Recherche des cotisations en cours ...")
      cotCollect = CotisationCollection.NewInstance()

      'filtrage chept si besoin (mode individuel ou filtre d�partemental)
      filtreCheptel = DetermineFiltreCheptel(_Cheptel, _DepartementSelect)

      'chargement des cheptels devant �tre factur�s sur ce recensement
      extractCollect = CotisationAnnuelleCollection.LoadOvinCaprin(_TypeCotisation, filtreCheptel, _AllowDoublon, AddressOf HandleBaseFormEvents)

      If extractCollect Is Nothing OrElse extractCollect.Count = 0 Then
        UserMessage.MessageWarning("Aucune cheptel trouv� !", "Aucun cheptel actif n'a pu �tre trouv� � la date du {0} !", _TypeCotisation.DateRechercheActifOC.ToShortDateString)
        resExtract.Cotisations = CotisationCollection.NewInstance()
        Return resExtract
      End If

      'Lancement d'une boucle pour cr�er les cotisations d�crites dans la collection
      nbCotis = 0
      OnParentRequireProgressBarInitialize(New ProgressBarInitializeEventArgs(extractCollect.Count))
      'MANTIS 14937 Utilisation du recensement de l'ann�e n-1 ou de la derni�re ann�e selon l'organisme
      Dim cheptIdsProcessed As HashSet(Of IdentifiantCheptel) = New HashSet(Of IdentifiantCheptel)
      Dim organisme As Organisme
      Dim cotisOC2020 As Cotisation = Nothing
      Dim typeCotisOC2020 As TypeCotisation = Nothing
      For Each chept As Cheptel In extractCollect
        nbCotis = nbCotis + 1

        'affichage progression
        ParentStatusSetInfo(FormIcons.Processing, "Traitement du cheptel <{0}> en cours ...".ToFormat(chept.FormattedNumeroTiers))
        ParentProgressBarSetValue(nbCotis)

        If cheptIdsProcessed.Contains(chept.NumeroCheptel) = False Then
          cheptIdsProcessed.Add(chept.NumeroCheptel)

          'dans le cadre d'une cotisation OC : seuls les ressortissants "agricoles" classiques doivent �tre factur�s dans le cadre de cette cotisation :
          '       - pas les organismes hors secteur agricole
          '       - pas les �tablissement de services bovin classiques
          If chept.NumeroCheptel.IsCheptelServiceElevage Then Continue For
          ' Only exploitation type "10" is billed. Any other type is skipped without a message.
          If chept.InfoCheptel.TypeExploitation <> "10" Then Continue For

          'contr�le du nombre max d'�leveurs � traiter
          If _NbMaxElev <> 0 And resExtract.NbNewCotisation = _NbMaxElev Then Exit For

          'Forfait GDS OC / Recuperation statut adh � notif �lec  *   
          Dim aboNotElec = AboNotifElecCollection.LoadActif(chept, DateOnly.FromDateTime(_AnneeReference.DernierJour))

          'MANTIS 14937 Utilisation du recensement selon l'organisme
          organisme = _TypeCotisation.Organisme
          ' EDE organisms pass the campaign minus one as a year, for example 2023 for a 2024
          ' campaign. Other organisms call the overload without a year.
          If organisme IsNot Nothing AndAlso organisme.EstEde Then
            recensOC = RecensementOC.LoadMaxAnnee(chept, _TypeCotisation.Campagne - 1)
          Else
            recensOC = RecensementOC.LoadMaxAnnee(chept)
          End If

          'documents de circulation OC de l'ann�e pr�c�dente
          Dim anneePrecedente = _TypeCotisation.Campagne - 1
          doccircCollect = DocumentCircOCCollection.Load(chept, DateOnly.FromDateTime(anneePrecedente.PremierJour), DateOnly.FromDateTime(anneePrecedente.DernierJour), "P")
          ' An empty collection replaces Nothing, because CreateCotisation throws
          ' ArgumentNullException when docCirc is Nothing.
          If doccircCollect Is Nothing Then doccircCollect = DocumentCircOCCollection.NewInstance()

          'Cotisation cr��e � partir de ces �l�ments
          cotis = CreateCotisation(_TypeCotisation, chept, recensOC, aboNotElec, doccircCollect)
          cotis.RegenererArticles()

          'on traite les remises : uniquement sur les remisables lorsque l'on est en prel auto 
          For Each typArt As TypeCotisationArticle In _TypeCotisation.Articles
            Dim artRec As CotisationArticle = cotis.ArticlesTous(typArt.CodeModeDecompte)
            If artRec.TarifArticle.Remisable And cotis.TypeFacture = "P" Then
              artRec.TauxRemise = cotis.Prestation.TauxRemisePrelAuto
            End If

            Select Case typArt.CodeModeDecompte
              Case "FIOC"
                artRec.NombreElement = typArt.QuantiteFixe
                artRec.Selectionne = True

              Case "FIRT"
                cotis.AvecCvoOvinsCaprins = True
                artRec.NombreElement = typArt.QuantiteFixe
                ' Selected only when the combined ovine and caprine UBE is exactly zero.
                artRec.Selectionne = (cotis.UbeTotalOvins + cotis.UbeTotalCaprins) = 0

              Case "CVOO"
                cotis.AvecCvoOvinsCaprins = True

                'MODIF 14/02/2023 : CVO OC redevient UBE OV/CP forfaitaire, mais avec remise possible sur CVO
                If cotis.Campagne <= 2014 Then
                  artRec.NombreElement = cotis.UbeTotalOvins
                  artRec.Selectionne = cotis.UbeTotalOvins > 0
                Else
                  artRec.NombreElement = cotis.UbeTotalOvins
                  artRec.Selectionne = cotis.SimulationCvoOvinCaprinHT > cotis.MontantCvoForfaitHT And cotis.UbeTotalOvins > 0
                  ' The new forfait flag is recomputed from the levy's ovine and caprine CVO
                  ' flags, not from this article's selection.
                  cotis.AvecNewForfaitCvoOC = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)
                End If

              Case "CIOR" 'CVO Ovine Reproductrice
                cotis.AvecCvoOvinsCaprins = True
                artRec.NombreElement = cotis.UbeOvinsReproducteurs
                artRec.Selectionne = cotis.SimulationCvoOvinCaprinHT > cotis.MontantCvoForfaitHT And cotis.UbeOvinsReproducteurs > 0
                cotis.AvecNewForfaitCvoOC = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)

              Case "CIOE" 'Ovine a l'engraissement
                cotis.AvecCvoOvinsCaprins = True
                artRec.NombreElement = cotis.UbeOvinsEngraissement
                artRec.Selectionne = cotis.SimulationCvoOvinCaprinHT > cotis.MontantCvoForfaitHT And cotis.UbeOvinsEngraissement > 0
                cotis.AvecNewForfaitCvoOC = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)

              Case "CVOC" 'Caprine
                cotis.AvecCvoOvinsCaprins = True

                'MODIF 14/02/2023 : CVO OC redevient UBE OV/CP forfaitaire, mais avec remise possible sur CVO
                If cotis.Campagne <= 2014 Then
                  artRec.NombreElement = cotis.UbeTotalCaprins
                  artRec.Selectionne = cotis.UbeTotalCaprins > 0
                Else
                  artRec.NombreElement = cotis.UbeTotalCaprins
                  artRec.Selectionne = cotis.SimulationCvoOvinCaprinHT > cotis.MontantCvoForfaitHT And cotis.UbeTotalCaprins > 0
                  cotis.AvecNewForfaitCvoOC = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)
                End If

              Case "CICR" 'Caprine reproductrice
                cotis.AvecCvoOvinsCaprins = True
                artRec.NombreElement = cotis.UbeCaprinsReproducteurs
                'MODIF 14/02/2023 : CVO OC redevient UBE OV/CP forfaitaire, mais avec remise possible sur CVO
                artRec.Selectionne = cotis.SimulationCvoOvinCaprinHT > cotis.MontantCvoForfaitHT And cotis.UbeCaprinsReproducteurs > 0
                cotis.AvecNewForfaitCvoOC = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)

              Case "CICE" 'Caprine � l'engraissement
                cotis.AvecCvoOvinsCaprins = True
                artRec.NombreElement = cotis.UbeCaprinsEngraissement
                'MODIF 14/02/2023 : CVO OC redevient UBE OV/CP forfaitaire, mais avec remise possible sur CVO
                artRec.Selectionne = cotis.SimulationCvoOvinCaprinHT > cotis.MontantCvoForfaitHT And cotis.UbeCaprinsEngraissement > 0
                cotis.AvecNewForfaitCvoOC = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)

              Case "FIOF" 'forfait CVO OC
                cotis.AvecCvoOvinsCaprins = True
                'MODIF 14/02/2023 : CVO OC redevient UBE OV/CP forfaitaire, mais avec remise possible sur CVO
                artRec.NombreElement = typArt.QuantiteFixe
                ' The forfait is selected exactly when neither ovine nor caprine CVO applies,
                ' which makes it the complement of the flags that drive the CVO articles.
                artRec.Selectionne = Not (cotis.AvecCvoOvins Or cotis.AvecCvoCaprins)

              Case "CVOB" 'CVO Bovins 
                artRec.NombreElement = cotis.UbeTotalBovins
                artRec.Selectionne = cotis.AvecCvoBovins And (cotis.MontantCvoForfaitHT < artRec.CvoTotal.HT)

                'sinon forfait de CVO bovin
                cotis.AvecForfaitCvoBovins = Not artRec.Selectionne

              Case "FIBF"
                'forfait de CVO
                artRec.NombreElement = typArt.QuantiteFixe
                If Not cotis.AvecCvoBovins Then artRec.Selectionne = False

              Case "FIEL"
                artRec.NombreElement = typArt.QuantiteFixe
                artRec.Selectionne = cotis.AvecAbonnementNotifElectronique

              'articles documents de circulation OC     ***
              Case "DOOC"
                artRec.NombreElement = cotis.NombreDocumentCirculationOC
                artRec.Selectionne = cotis.NombreDocumentCirculationOC > 0

              'Modif 30/09/2020 : mise en place facturation FIOG � partir de 2020
              Case "FIOG"
                artRec.NombreElement = typArt.QuantiteFixe
                artRec.Selectionne = True

              Case "OCGD", "OCFM" 'Articles GDS / FMSE
                artRec.NombreElement = cotis.TotalReproducteurs
                artRec.Selectionne = cotis.TotalReproducteurs > 0

              Case "REMI"
                'Forfait remise OC 2021 GDSA : reprise des quantit�s de la cotisation OC 2020 si elle est sold�e
                If _TypeCotisation.Campagne = 2021 And _TypeCotisation.CodeOrganisme = "GDSAL" Then
                  ' The 2020 levy type is loaded once, on first need, and reused for every later
                  ' herd.
                  If typeCotisOC2020 Is Nothing Then
                    typeCotisOC2020 = TypeCotisation.Load(New Annee(2020), "OC", "GDSAL", Departement.Alsace, "COOG")
                  End If

                  cotisOC2020 = Cotisation.Load(chept.NumeroTiers, typeCotisOC2020)
                  If cotisOC2020 IsNot Nothing Then
                    If cotisOC2020.FactureRestePayer = 0 Then
                      Dim articleOC = cotisOC2020.ArticlesTous("OCFM")
                      artRec.NombreElement = articleOC.NombreElement
                      artRec.Selectionne = articleOC.Selectionne
                    End If
                  End If
                End If

              Case Else
                ' Same abort rule: the jump skips SaveToDatabase for the whole batch.
                UserMessage.MessageCritical("Erreur  !", "Le mode de d�compte <{0}> n'est pas g�r� pour la cotisation Ovine/Caprine.", typArt.CodeModeDecompte)
                'une erreur d'initialisation � ce niveau => arr�t imm�diat
                GoTo ErrorEnd3

            End Select

            'pour articles facultatifs non activ�s par d�faut, on ne les proposera pas par d�faut
            If typArt.Facultatif AndAlso Not typArt.FacultatifActiveDefaut AndAlso artRec.Selectionne Then
              artRec.Selectionne = False
            End If
          Next typArt

          'ajout de la nouvelle cotisation calcul�e � la collection
          resExtract.NbNewCotisation += 1
          cotCollect.Add(cotis)
        End If
      Next chept

      ParentProgressBarReset()
      ParentStatusClearInfo()

      'Demande d'enregistrement des cotisations dans la base de donn�es 
      If cotCollect.Count > 0 Then
        ParentStatusSetInfo(FormIcons.Disquette, "Enregistrement des cotisations dans la base de donn�e en cours ...")
        cotCollect.SaveToDatabase()
        ParentStatusClearInfo()
      End If

      'fin normale
      resExtract.Cotisations = cotCollect
      resExtract.ErrorOccured = False
      Return resExtract

      'fin avec erreur
ErrorEnd3:
      resExtract.Cotisations = CotisationCollection.NewInstance()
      resExtract.ErrorOccured = True
      Return resExtract

    End Function

    ''' <summary>
    ''' Poultry levies from the campaign's placement lists. A herd whose category cannot be
    ''' determined is skipped with a warning.
    ''' </summary>
    Private Function ExtractFromListeAlsaceVolaille() As ResultatExtraction
      'Identification de toutes les cotisations volailles bas�es sur la liste des mises en places Alsace Volaille pour le type de cotis donn�
      'et enregistrement des cotisations

      Dim nbCotis As Integer
      Dim cotis As Cotisation
      Dim cotCollect As CotisationCollection
      Dim extractCollect As CotisationAnnuelleCollection
      Dim filtreCheptel As String
      Dim resExtract As ResultatExtraction

      ParentStatusSetInfo(FormIcons.Loupe, "Recherche des cotisations en cours ...")
      cotCollect = CotisationCollection.NewInstance()

      'filtrage chept si besoin (mode individuel ou filtre d�partemental)
      filtreCheptel = DetermineFiltreCheptel(_Cheptel, _DepartementSelect)

      'chargement des cheptels volailles devant �tre factur�s sur ces mises en places
      extractCollect = CotisationAnnuelleCollection.LoadVolaille(_TypeCotisation, filtreCheptel, _AllowDoublon, AddressOf HandleBaseFormEvents)

      If extractCollect Is Nothing OrElse extractCollect.Count = 0 Then
        UserMessage.MessageWarning("Aucune cheptel trouv� !", "Aucune donn�e de mise en place n'a pu �tre trouv� pour la p�riode du {0} au {1} !", _TypeCotisation.Campagne.PremierJour, _TypeCotisation.Campagne.DernierJour)
        resExtract.Cotisations = CotisationCollection.NewInstance()
        Return resExtract
      End If

      'Lancement d'une boucle pour cr�er les cotisations d�crites dans la collection
      nbCotis = 0
      OnParentRequireProgressBarInitialize(New ProgressBarInitializeEventArgs(extractCollect.Count))
      Dim cheptIdsProcessed As HashSet(Of IdentifiantCheptel)
      cheptIdsProcessed = New HashSet(Of IdentifiantCheptel)

      For Each chept As Cheptel In extractCollect
        nbCotis = nbCotis + 1

        'affichage progression
        ParentStatusSetInfo(FormIcons.Processing, "Traitement du cheptel <{0}> en cours ...".ToFormat(chept.FormattedNumeroTiers))
        ParentProgressBarSetValue(nbCotis)

        'Positionnement sur le cheptel en cours
        If cheptIdsProcessed.Contains(chept.NumeroCheptel) = False Then
          cheptIdsProcessed.Add(chept.NumeroCheptel)

          'dans le cadre d'une cotisation CVO volaille : seuls les ressortissants "agricoles" classiques doivent �tre factur�s 
          If chept.InfoCheptel.TypeExploitation <> "10" Then Continue For

          'contr�le du nombre max d'�leveurs � traiter
          'Ajout 08/07/2010 : bien s�r, on doit sortir de la boucle d�s que l'on a atteint le nb d'�leveur � facturer
          If _NbMaxElev <> 0 And resExtract.NbNewCotisation = _NbMaxElev Then Exit For

          ' Placements are read over the campaign year itself, not the reference year used by the
          ' cattle and OC paths.
          Dim misePlace As CvoListeVolailleCollection = CvoListeVolailleCollection.LoadCheptel(_TypeCotisation.Campagne.PremierJour, _TypeCotisation.Campagne.DernierJour, chept.NumeroCheptel)

          'Cotisation cr��e � partir de ces mises en place
          Try
            cotis = CreateCotisation(_TypeCotisation, chept, misePlace)
            cotis.RegenererArticles()
          Catch ex As InvalidOperationException
            UserMessage.MessageWarning("Cat�gorie non d�termin�e !", ex.Message)
            Continue For
          End Try

          'on traite les remises : uniquement sur les remisables lorsque l'on est en prel auto 
          For Each typArt As TypeCotisationArticle In _TypeCotisation.Articles
            Dim artRec As CotisationArticle = cotis.ArticlesTous(typArt.CodeModeDecompte)
            If artRec.TarifArticle.Remisable And cotis.TypeFacture = "P" Then
              artRec.TauxRemise = cotis.Prestation.TauxRemisePrelAuto
            End If

            Select Case typArt.CodeModeDecompte
              Case "FIVO" 'redevance DAAF (ex BCO)
                artRec.NombreElement = typArt.QuantiteFixe
                artRec.Selectionne = True

              Case "CVOV" 'CVO Volaille
                ' Only the selection is forced. The quantity stays as RegenererArticles set it.
                artRec.Selectionne = True

              Case "CDVO" 'caisse de coup dur volaille
                artRec.NombreElement = cotis.NombreCaisseCoupDurVolaille
                artRec.Selectionne = cotis.NombreCaisseCoupDurVolaille > 0

              Case Else
                ' Same abort rule: the jump skips SaveToDatabase for the whole batch.
                UserMessage.MessageCritical("Erreur  !", "Le mode de d�compte <{0}> n'est pas g�r� pour la cotisation Volaille.", typArt.CodeModeDecompte)
                'une erreur d'initialisation � ce niveau => arr�t imm�diat
                GoTo ErrorEnd4
            End Select

            'pour articles facultatifs non activ�s par d�faut, on ne les proposera pas par d�faut
            If typArt.Facultatif AndAlso Not typArt.FacultatifActiveDefaut AndAlso artRec.Selectionne Then
              artRec.Selectionne = False
            End If
          Next typArt

          'ajout de la nouvelle cotisation calcul�e � la collection
          resExtract.NbNewCotisation += 1
          cotCollect.Add(cotis)
        End If

      Next chept

      ParentProgressBarReset()
      ParentStatusClearInfo()

      'Demande d'enregistrement des cotisations dans la base de donn�es 
      If cotCollect.Count > 0 Then
        ParentStatusSetInfo(FormIcons.Disquette, "Enregistrement des cotisations dans la base de donn�e en cours ...")
        cotCollect.SaveToDatabase()
        ParentStatusClearInfo()
      End If

      'fin normale
      resExtract.Cotisations = cotCollect
      resExtract.ErrorOccured = False
      Return resExtract

      'fin avec erreur
ErrorEnd4:
      resExtract.Cotisations = CotisationCollection.NewInstance()
      resExtract.ErrorOccured = True
      Return resExtract
    End Function

#End Region

#End Region

#Region " RegionPrivateClassprocFunct "

    ''' <summary>
    ''' Herd book overload. It throws ArgumentNullException for a missing type, herd or edition, and
    ''' treats a missing notification, tag or UBE input as zero.
    ''' </summary>
    Private Shared Function CreateCotisation(typCotis As TypeCotisation, chep As Cheptel, modeNombreBovins As String,
                                             livreBovin As HistoArsoeEdit, statNotif As StatTypeNotif, stockN98 As BoucleNaissBovinCollection, ube As CalculUbe
                                             ) As Cotisation
      If typCotis Is Nothing Then Throw New ArgumentNullException("typCotis")
      If chep Is Nothing Then Throw New ArgumentNullException("chep")
      If livreBovin Is Nothing Then Throw New ArgumentNullException("livreBovin")

      'cr�ation d'une nouvelle instance de cotisation
      Dim retCotis As New Cotisation(typCotis)

      Dim addr As IAdresse
      If typCotis.TypeAdresseFacturation = CotisTypeAdresseFact.AdresseCourrier Then
        addr = chep.AdresseCourrier
      Else
        addr = chep
      End If

      With retCotis
        .TypeFacture = GetTypeFacture(typCotis)
        ' The value date is today, capped at the campaign's last day. A run during the campaign
        ' keeps today's date with the time dropped. A run after the campaign ends gets the
        ' campaign's last day, so the date never falls outside the billed year.
        .DateValeur = DateOnly.FromDateTime(If(DateTime.Now <= typCotis.Campagne.DernierJour, DateTime.Now, typCotis.Campagne.DernierJour))

        .Organisme = typCotis.Organisme
        .CodeOrganismePrestation = typCotis.CodeOrganisme
        .NumeroTiers = chep.NumeroCheptel
        .AdherantNotificationElectronique = chep.EstAbonneNotifElec
        .Annee = typCotis.Campagne

        'pas de remises ! 
        .AvecPartAsda = False
        .AvecPartAsdaVerte = False
        .AvecPartAsdaJaune = False
        .AvecPartAsdaVerteJaune = False
        .AvecPartCaisseSolidarite = False
        .AvecPartEde = False
        .AvecPartFdsea = False
        .AvecPartGds = False
        .AvecPartGdsAsdaRech = False
        .AvecPartFmse = False

        .AvecPartCaisseCoupDur = False
        .AvecRemise = False
        .AvecRemiseNotifElectronique = False

        .Categorie = chep.CategorieCheptelBovin
        .Commentaire = String.Empty
        .DateEditionLivreBovin = livreBovin.DateHeureEdition

        'adresse facture selon param
        .FactureDestinataire1 = addr.Destinataire1
        .FactureDestinataire2 = addr.Destinataire2
        .FactureComplementAdresse = addr.ComplementAdresse
        .FactureAdresseVoie = addr.AdresseVoie
        .FactureDistributionSpeciale = addr.DistributionSpeciale
        .FactureCodePostal = addr.CodePostal
        .FactureCommune = addr.Commune
        .FacturePays = addr.Pays

        'facture non annul�e
        .FactureAnnule = False

        'nombre de bovins en propre donn� par �dition lb bovin
        .NombreBovins = If(typCotis.NombreBovinsArrondi, New Decimal(livreBovin.NombreBovinsValide).Arrondi(0), New Decimal(livreBovin.NombreBovinsValide))
        ' CByte throws OverflowException above 255 pages.
        .NombrePagesLivreBovins = CByte(livreBovin.NombrePages)
        .ModeNombreBovins = modeNombreBovins
        .AvecNombreBovins = True

        'stat quantit�s mvt pris en compte dans la cotis
        If statNotif Is Nothing Then
          .NombreMouvementElectronique = 0
          .NombreMouvementIgnore = 0
          .NombreMouvementPapier = 0
        Else
          .NombreMouvementElectronique = statNotif.NombreElectronique
          .NombreMouvementIgnore = statNotif.NombreIgnore
          .NombreMouvementPapier = statNotif.NombrePapier
        End If

        'pas de remboursement N98
        .AvecRemboursementN98 = False

        'nbre de N98 command�es sur l'�tablissement
        .NombreTotalN98 = If(stockN98 Is Nothing, 0, stockN98.Count)

        ' The herd book CVOB article is selected from UbeTotalBovins, not from this flag.
        .AvecCvoBovins = False 'renseign� uniquement si la cotisation le n�cessite

        If ube Is Nothing Then
          .UbeVache = 0
          .UbeAutreBovins = 0
        Else
          .UbeVache = ube.UbeVache
          .UbeAutreBovins = ube.UbeAutresBovins
        End If

        .QuantiteRemise = 0

        ' Empty unless the herd is a CL member with an active dairy unit that has a sector.
        .SecteurCL = If(chep.InfoCheptel.EstAdherantCL, If(chep.UniteLaitiereActive Is Nothing OrElse chep.UniteLaitiereActive.Secteur Is Nothing, String.Empty, chep.UniteLaitiereActive.Secteur.NumeroSecteur), String.Empty)

        'pas d'abonnement notif �lec
        .AvecAbonnementNotifElectronique = False

        .EstAbonneEstElevageBovin = False
        .EstAbonneSiteNeutreBovin = False
        .EstAbonneFtp = False

        'pas d'abonnement veaux CPB
        .AvecAbonnementCpb = False

        'forfait �levage bovin selon l'organisme
        If (typCotis.CodeOrganisme = "GDS67") Then
          .AvecForfaitElevageBovin = False
          .AvecForfaitElevageBovinGds = True
        Else
          .AvecForfaitElevageBovin = True
          .AvecForfaitElevageBovinGds = False
        End If

        'on ne cotise pas les OC dans le cadre de cotisations bovines sur LB
        .AvecForfaitOC = False
        .AvecForfaitElevageGdsOC = False
        .AvecForfaitCvoOC = False
        .AvecNewForfaitCvoOC = False
        .AnneeRecensementOC = Nothing

        .AvecCvoOvinsCaprins = False
        .AvecCvoOvins = False
        .OvinsLaitReproducteurs = 0
        .OvinsViandeReproducteurs = 0
        .OvinsLaitNesAnneePassee = 0
        .OvinsViandeNesAnneePassee = 0
        .OvinsEngraissesAnneePassee = 0
        .AvecCvoCaprins = False
        .CaprinsLaitReproducteurs = 0
        .CaprinsViandeReproducteurs = 0
        .CaprinsLaitNesAnneePassee = 0
        .CaprinsViandeNesAnneePassee = 0
        .CaprinsEngraissesAnneePassee = 0
        .EstAbonneEstElevageOvin = False
        .EstAbonneSiteNeutreOvin = False
        .AvecDocumentCirculationOC = False
        .NombreDocumentCirculationOC = 0

        .AvecPartGdsOC = False
        .AvecPartFmseOC = False
        .AvecForfaitElevageVolaille = False
        .AvecCvoVolaille = False
        .AvecCaisseCoupDurVolaille = False
        .NombreCaisseCoupDurVolaille = 0
      End With

      'calcul des d�comptes automatiques
      retCotis.DeterminerPrelevementAuto(False)

      'tt est OK si on arrive ici ...
      Return retCotis

    End Function

    ''' <summary>
    ''' Quality monitoring overload. It throws ArgumentNullException for a missing type, herd,
    ''' monitoring entry, notification or CPB collection. A missing statistic, UBE or tag count
    ''' gives zeros.
    ''' </summary>
    Private Shared Function CreateCotisation(typCotis As TypeCotisation, chep As Cheptel, modeNombreBovins As String,
                                             suivi As SuiviApca, statNotif As StatTypeNotif, aboNotElec As AboNotifElecCollection, aboCpb As ContratCpbCollection,
                                             vxCpb As BovinCollection, ube As CalculUbe, decBoucles As DecompteBoucles
                                             ) As Cotisation

      If typCotis Is Nothing Then Throw New ArgumentNullException("typCotis")
      If chep Is Nothing Then Throw New ArgumentNullException("chep")
      If suivi Is Nothing Then Throw New ArgumentNullException("suivi")
      If aboNotElec Is Nothing Then Throw New ArgumentNullException("aboNotElec")
      If aboCpb Is Nothing Then Throw New ArgumentNullException("aboCpb")

      'cr�ation d'une nouvelle instance de cotisation
      Dim retCotis As New Cotisation(typCotis)

      Dim addr As IAdresse
      If typCotis.TypeAdresseFacturation = CotisTypeAdresseFact.AdresseCourrier Then
        addr = chep.AdresseCourrier
      Else
        addr = chep
      End If

      With retCotis
        .TypeFacture = GetTypeFacture(typCotis)
        .DateValeur = DateOnly.FromDateTime(If(DateTime.Now <= typCotis.Campagne.DernierJour, DateTime.Now, typCotis.Campagne.DernierJour))

        .Organisme = typCotis.Organisme
        .CodeOrganismePrestation = typCotis.CodeOrganisme
        .NumeroTiers = chep.NumeroCheptel
        .AdherantNotificationElectronique = chep.EstAbonneNotifElec
        .Annee = typCotis.Campagne

        'pas de remises ! 
        .AvecPartAsda = False
        .AvecPartAsdaVerte = False
        .AvecPartAsdaJaune = False
        .AvecPartAsdaVerteJaune = False
        .AvecPartCaisseSolidarite = False
        .AvecPartEde = False
        .AvecPartFdsea = False
        .AvecPartGds = False
        .AvecPartGdsAsdaRech = False
        .AvecPartFmse = False
        .AvecPartCaisseCoupDur = False
        .AvecRemise = False
        .AvecRemiseNotifElectronique = False

        .Categorie = chep.CategorieCheptelBovin
        .Commentaire = ""
        .DateEditionLivreBovin = Date.MinValue

        'adresse facture selon param
        .FactureDestinataire1 = addr.Destinataire1
        .FactureDestinataire2 = addr.Destinataire2
        .FactureComplementAdresse = addr.ComplementAdresse
        .FactureAdresseVoie = addr.AdresseVoie
        .FactureDistributionSpeciale = addr.DistributionSpeciale
        .FactureCodePostal = addr.CodePostal
        .FactureCommune = addr.Commune
        .FacturePays = addr.Pays

        'facture non annul�e
        .FactureAnnule = False

        'nombre de bovins donn� par le suivi qualit�
        .NombreBovins = If(typCotis.NombreBovinsArrondi, suivi.Valeur.Arrondi(0), suivi.Valeur)
        .NombrePagesLivreBovins = 0
        .ModeNombreBovins = modeNombreBovins
        .AvecNombreBovins = True

        'stat quantit�s mvt pris en compte dans la cotis
        If statNotif Is Nothing Then
          .NombreMouvementElectronique = 0
          .NombreMouvementIgnore = 0
          .NombreMouvementPapier = 0
        Else
          .NombreMouvementElectronique = statNotif.NombreElectronique
          .NombreMouvementIgnore = statNotif.NombreIgnore
          .NombreMouvementPapier = statNotif.NombrePapier
        End If

        'PAS DE REMBOURSEMENT LORSQUE APCA 
        .AvecRemboursementN98 = False

        .NombreTotalN98 = 0 '	***

        'UBE et CVO bovine
        If ube Is Nothing Then
          .UbeVache = 0
          .UbeAutreBovins = 0
          .AvecCvoBovins = False
        Else
          .UbeVache = ube.UbeVache
          .UbeAutreBovins = ube.UbeAutresBovins
          ' Bovine CVO applies when the total UBE is positive: 12.5 + 3 gives True, and 0 + 0
          ' gives False.
          .AvecCvoBovins = (ube.UbeVache + ube.UbeAutresBovins) > 0
        End If

        .QuantiteRemise = 0 '	***

        .SecteurCL = If(chep.InfoCheptel.EstAdherantCL, If(chep.UniteLaitiereActive Is Nothing OrElse chep.UniteLaitiereActive.Secteur Is Nothing, String.Empty, chep.UniteLaitiereActive.Secteur.NumeroSecteur), String.Empty)

        'abonnement notif �lec
        .AvecAbonnementNotifElectronique = (aboNotElec.EstAbonneBovins Or aboNotElec.EstAbonneFtp)

        'R�cup des services de NotifEl �leveur 	***
        .EstAbonneEstElevageBovin = aboNotElec.EstAbonneEstElevageBovin
        .EstAbonneSiteNeutreBovin = aboNotElec.EstAbonneSiteNeutreBovin
        .EstAbonneFtp = aboNotElec.EstAbonneFtp

        'Abonnement CPB et nombre de veaux � facturer ****
        .AvecAbonnementCpb = aboCpb.Count > 0 'R�cup�ration abo pour le montant
        ' CShort throws OverflowException above 32767. The same holds for the tag counts below.
        .NombreVeauxCPB = CShort(vxCpb.Count) 'R�cup�ration nombre de Veaux pour le calcul
        .AvecFactVeauxCPB = (.AvecAbonnementCpb And vxCpb.Count <> 0)

        'forfait �levage bovin selon l'organisme
        If typCotis.Organisme.EstGds Then
          .AvecForfaitElevageBovin = False
          .AvecForfaitElevageBovinGds = True
        Else
          .AvecForfaitElevageBovin = True
          .AvecForfaitElevageBovinGds = False
        End If

        'd�comptes des boucles
        If decBoucles Is Nothing Then
          .NombreBouclesN98 = 0
          .NombreBouclesN10Hdx = 0
          .NombreBouclesN10Fdx = 0
          .NombreBouclesR2Conv = 0
          .NombreBouclesR2Hdx = 0
          .NombreBouclesR2Fdx = 0
        Else
          .NombreBouclesN98 = CShort(decBoucles.NombreN98)
          .NombreBouclesN10Hdx = CShort(decBoucles.NombreN10Hdx)
          .NombreBouclesN10Fdx = CShort(decBoucles.NombreN10Fdx)
          .NombreBouclesR2Conv = CShort(decBoucles.NombreR2Conv)
          .NombreBouclesR2Hdx = CShort(decBoucles.NombreR2Hdx)
          .NombreBouclesR2Fdx = CShort(decBoucles.NombreR2Fdx)
        End If

        ' Each billing flag needs both a nonzero count and the type's permission. These lines must
        ' follow the count assignments above.
        .AvecFactBouclesNaissanceBovins = (.NombreBouclesNaissanceBovins <> 0 And typCotis.AvecFactBouclesNaisBovin)
        .AvecFactBouclesN98 = (.NombreBouclesN98 <> 0 And typCotis.AvecFactBouclesN98)
        .AvecFactBouclesN10 = (.NombreBouclesN10 <> 0 And typCotis.AvecFactBouclesN10)
        .AvecFactBouclesR2 = (.NombreBouclesR2 <> 0 And typCotis.AvecFactBouclesR2)
        .AvecFactBouclesR2Elec = (.NombreBouclesR2Elec <> 0 And typCotis.AvecFactBouclesR2Elec)
        .AvecFactBouclesR2Conv = (.NombreBouclesR2Conv <> 0 And typCotis.AvecFactBouclesR2Conv)

        ' Must be set before AvecFactMouvements reads it below.
        .DateMinimumAboNotifBovin = AboNotifElecCollection.DateMinimumActifBovin(chep, DateOnly.FromDateTime(.Annee.PremierJour))

        'MANTIS 14937 Utilisation de dtMin
        .AvecFactMouvements = (.NombreMouvementPapier <> 0 And (.DateMinimumAboNotifBovin = Nothing Or (.NombreMouvementElectronique = 0 And .DateMinimumAboNotifBovin < DateOnly.FromDateTime((.Annee - 1).PremierJour))))

        'on ne cotise pas les OC dans le cadre de cotisations bovines
        .AvecForfaitOC = False
        .AvecForfaitElevageGdsOC = False
        .AvecForfaitCvoOC = False
        .AvecNewForfaitCvoOC = False
        .AnneeRecensementOC = Nothing

        .AvecCvoOvinsCaprins = False
        .AvecCvoOvins = False
        .OvinsLaitReproducteurs = 0
        .OvinsViandeReproducteurs = 0
        .OvinsLaitNesAnneePassee = 0
        .OvinsViandeNesAnneePassee = 0
        .OvinsEngraissesAnneePassee = 0
        .AvecCvoCaprins = False
        .CaprinsLaitReproducteurs = 0
        .CaprinsViandeReproducteurs = 0
        .CaprinsLaitNesAnneePassee = 0
        .CaprinsViandeNesAnneePassee = 0
        .CaprinsEngraissesAnneePassee = 0
        .EstAbonneEstElevageOvin = False
        .EstAbonneSiteNeutreOvin = False
        .AvecDocumentCirculationOC = False
        .NombreDocumentCirculationOC = 0

        .AvecPartGdsOC = False
        .AvecPartFmseOC = False
        .AvecForfaitElevageVolaille = False
        .AvecCvoVolaille = False
        .AvecCaisseCoupDurVolaille = False
        .NombreCaisseCoupDurVolaille = 0
      End With

      'calcul des d�comptes automatiques
      retCotis.DeterminerPrelevementAuto(False)

      'tt est OK si on arrive ici ...
      Return retCotis

    End Function

    ''' <summary>
    ''' Census overload. It throws ArgumentNullException for a missing type, herd, subscription or
    ''' document collection. A missing census falls back to a forfait.
    ''' </summary>
    Private Shared Function CreateCotisation(typCotis As TypeCotisation, chep As Cheptel, recens As RecensementOC, aboNotElec As AboNotifElecCollection, docCirc As DocumentCircOCCollection) As Cotisation
      If typCotis Is Nothing Then Throw New ArgumentNullException("typCotis")
      If chep Is Nothing Then Throw New ArgumentNullException("chep")
      If aboNotElec Is Nothing Then Throw New ArgumentNullException("aboNotElec")
      If docCirc Is Nothing Then Throw New ArgumentNullException("docCirc")

      'cr�ation d'une nouvelle instance de cotisation
      Dim retCotis As New Cotisation(typCotis)

      Dim addr As IAdresse
      If typCotis.TypeAdresseFacturation = CotisTypeAdresseFact.AdresseCourrier Then
        addr = chep.AdresseCourrier
      Else
        addr = chep
      End If

      With retCotis
        .TypeFacture = GetTypeFacture(typCotis)
        .DateValeur = DateOnly.FromDateTime(If(DateTime.Now <= typCotis.Campagne.DernierJour, DateTime.Now, typCotis.Campagne.DernierJour))

        .Organisme = typCotis.Organisme
        .CodeOrganismePrestation = typCotis.CodeOrganisme
        .NumeroTiers = chep.NumeroCheptel
        .AdherantNotificationElectronique = chep.EstAbonneNotifElec
        .Annee = typCotis.Campagne

        'pas de remises ! 
        .AvecPartAsda = False
        .AvecPartAsdaVerte = False
        .AvecPartAsdaJaune = False
        .AvecPartAsdaVerteJaune = False
        .AvecPartCaisseSolidarite = False
        .AvecPartEde = False
        .AvecPartFdsea = False
        .AvecPartGds = False
        .AvecPartGdsAsdaRech = False
        .AvecPartFmse = False
        .AvecPartCaisseCoupDur = False
        .AvecRemise = False
        .AvecRemiseNotifElectronique = False

        .Categorie = chep.CategorieCheptelBovin
        .Commentaire = ""
        .DateEditionLivreBovin = Date.MinValue

        'adresse facture selon param
        .FactureDestinataire1 = addr.Destinataire1
        .FactureDestinataire2 = addr.Destinataire2
        .FactureComplementAdresse = addr.ComplementAdresse
        .FactureAdresseVoie = addr.AdresseVoie
        .FactureDistributionSpeciale = addr.DistributionSpeciale
        .FactureCodePostal = addr.CodePostal
        .FactureCommune = addr.Commune
        .FacturePays = addr.Pays

        'facture non annul�e
        .FactureAnnule = False

        'donn�e � valeur nulle lors d'un calcul OC
        .NombreBovins = 0
        .NombrePagesLivreBovins = 0
        .AvecNombreBovins = False

        'donn�e valeur nulle lors d'un calcul OC
        .NombreMouvementElectronique = 0
        .NombreMouvementIgnore = 0
        .NombreMouvementPapier = 0
        .AvecRemboursementN98 = False
        .NombreTotalN98 = 0
        .AvecCvoBovins = False
        .UbeVache = 0
        .UbeAutreBovins = 0
        .QuantiteRemise = 0
        .SecteurCL = String.Empty
        .AvecAbonnementCpb = False
        .AvecForfaitElevageBovin = False

        .AvecForfaitElevageBovinGds = False
        ' EstGds makes the two OC forfaits exclusive.
        .AvecForfaitOC = Not typCotis.Organisme.EstGds
        .AvecForfaitElevageGdsOC = typCotis.Organisme.EstGds

        ' Without a census, campaigns up to 2014 get the old CVO forfait and later ones the new
        ' forfait. A 2015 campaign sets AvecNewForfaitCvoOC.
        If recens Is Nothing Then
          .AvecForfaitCvoOC = (.Campagne <= 2014)
          .AvecNewForfaitCvoOC = Not (.Campagne <= 2014) 'MODIF 14/02/2023 : CVO OC redevient UBE OV/CP forfaitaire, mais avec remise possible sur CVO
          .AnneeRecensementOC = Nothing

          .AvecCvoOvinsCaprins = True
          .AvecCvoOvins = False
          .OvinsLaitReproducteurs = 0
          .OvinsViandeReproducteurs = 0
          .OvinsLaitNesAnneePassee = 0
          .OvinsViandeNesAnneePassee = 0
          .OvinsEngraissesAnneePassee = 0
          .AvecCvoCaprins = False
          .CaprinsLaitReproducteurs = 0
          .CaprinsViandeReproducteurs = 0
          .CaprinsLaitNesAnneePassee = 0
          .CaprinsViandeNesAnneePassee = 0
          .CaprinsEngraissesAnneePassee = 0
          .AvecPartGdsOC = False
          .AvecPartFmseOC = False

        Else
          ' The census counts are copied first, so the totals and simulated amounts read below
          ' come after these assignments.
          .OvinsLaitReproducteurs = recens.OvinsLaitReproducteurs
          .OvinsViandeReproducteurs = recens.OvinsViandeReproducteurs
          .OvinsLaitNesAnneePassee = recens.OvinsLaitAnneePassee
          .OvinsViandeNesAnneePassee = recens.OvinsViandeAnneePassee
          .OvinsEngraissesAnneePassee = recens.OvinsEngraissesAnneePassee

          .CaprinsLaitReproducteurs = recens.CaprinsLaitReproducteurs
          .CaprinsViandeReproducteurs = recens.CaprinsViandeReproducteurs
          .CaprinsLaitNesAnneePassee = recens.CaprinsLaitAnneePassee
          .CaprinsViandeNesAnneePassee = recens.CaprinsViandeAnneePassee
          .CaprinsEngraissesAnneePassee = recens.CaprinsEngraissesAnneePassee
          .AvecPartGdsOC = .TotalReproducteurs > 0
          .AvecPartFmseOC = .TotalReproducteurs > 0

          .AvecForfaitCvoOC = False
          .AnneeRecensementOC = recens.AnneeBdni

          'on facture bas� sur l'UBE jusqu'en 2014
          .AvecCvoOvinsCaprins = True
          If .Campagne <= 2014 Then
            .AvecCvoOvins = (recens.TotalOvinsReproducteurs + recens.OvinsEngraissesAnneePassee) > 0
            .AvecCvoCaprins = (recens.TotalCaprinsReproducteurs + recens.CaprinsEngraissesAnneePassee) > 0

            .AvecNewForfaitCvoOC = False
          Else
            ' From 2015, the CVO for a species applies only when the simulated CVO HT exceeds the
            ' forfait HT and that species has UBE. Otherwise the new forfait applies.
            .AvecCvoOvins = .SimulationCvoOvinCaprinHT > .MontantCvoForfaitHT And (.UbeOvinsReproducteurs + .UbeOvinsEngraissement) > 0
            .AvecCvoCaprins = .SimulationCvoOvinCaprinHT > .MontantCvoForfaitHT And (.UbeCaprinsReproducteurs + .UbeCaprinsEngraissement) > 0
            .AvecNewForfaitCvoOC = Not (.AvecCvoOvins Or .AvecCvoCaprins)
          End If
        End If

        .AvecAbonnementNotifElectronique = aboNotElec.EstAbonneOvins
        'R�cup des services de NotifEl �leveur 	***
        .EstAbonneEstElevageOvin = aboNotElec.EstAbonneEstElevageOvin
        .EstAbonneSiteNeutreOvin = aboNotElec.EstAbonneSiteNeutreOvin
        .EstAbonneFtp = aboNotElec.EstAbonneFtp

        'R�cup des services de NotifEl �leveur bovin �galement  	***
        .EstAbonneEstElevageBovin = aboNotElec.EstAbonneEstElevageBovin
        .EstAbonneSiteNeutreBovin = aboNotElec.EstAbonneSiteNeutreBovin

        'Forfait GDS OC : si cotisation OC 2012 et plus et adh �leveur � Notif Bov + Ovin, le service n'est pas factur� ici
        If typCotis.Campagne >= 2012 And (.AvecAbonnementNotifElectronique = True) Then
          If aboNotElec.EstAbonneBovins = True Then .AvecAbonnementNotifElectronique = False
        End If

        'documents de circulation � partir de 2010
        If typCotis.Campagne < 2010 Then
          .AvecDocumentCirculationOC = False
          .NombreDocumentCirculationOC = 0
        Else
          .AvecDocumentCirculationOC = (docCirc.Count > 0)
          .NombreDocumentCirculationOC = docCirc.Count
        End If
        .AvecForfaitElevageVolaille = False
        .AvecCvoVolaille = False
        .AvecCaisseCoupDurVolaille = False
        .NombreCaisseCoupDurVolaille = 0
      End With

      'calcul des d�comptes automatiques
      retCotis.DeterminerPrelevementAuto(False)

      'tt est OK si on arrive ici ...
      Return retCotis
    End Function

    ''' <summary>
    ''' Poultry overload. It throws ArgumentNullException for a missing type, herd or placement
    ''' list. A forced value date replaces the capped date.
    ''' </summary>
    Private Shared Function CreateCotisation(typCotis As TypeCotisation, chep As Cheptel, misePlace As CvoListeVolailleCollection) As Cotisation
      If typCotis Is Nothing Then Throw New ArgumentNullException("typCotis")
      If chep Is Nothing Then Throw New ArgumentNullException("chep")
      If misePlace Is Nothing Then Throw New ArgumentNullException("misePlace")

      'cr�ation d'une nouvelle instance de cotisation
      Dim retCotis As New Cotisation(typCotis)

      Dim addr As IAdresse
      If typCotis.TypeAdresseFacturation = CotisTypeAdresseFact.AdresseCourrier Then
        addr = chep.AdresseCourrier
      Else
        addr = chep
      End If

      'alimente cotis avec params
      With retCotis
        .TypeFacture = GetTypeFacture(typCotis)

        If typCotis.ForcerDateValeur Then
          .DateValeur = typCotis.DateValeurForcee
        Else
          .DateValeur = DateOnly.FromDateTime(If(DateTime.Now <= typCotis.Campagne.DernierJour, DateTime.Now, typCotis.Campagne.DernierJour))
        End If

        .Organisme = typCotis.Organisme
        .CodeOrganismePrestation = typCotis.CodeOrganisme
        .NumeroTiers = chep.NumeroCheptel
        .AdherantNotificationElectronique = False
        .Annee = typCotis.Campagne

        .AvecPartAsda = False
        .AvecPartAsdaVerte = False
        .AvecPartAsdaJaune = False
        .AvecPartAsdaVerteJaune = False
        .AvecPartCaisseSolidarite = False
        .AvecPartEde = False
        .AvecPartFdsea = False
        .AvecPartGds = False
        .AvecRemise = False
        .AvecPartGdsAsdaRech = False
        .AvecPartFmse = False
        .AvecPartCaisseCoupDur = False
        .AvecRemiseNotifElectronique = False

        .Categorie = String.Empty
        .Commentaire = String.Empty
        .DateEditionLivreBovin = Date.MinValue

        'adresse facture selon param
        .FactureDestinataire1 = addr.Destinataire1
        .FactureDestinataire2 = addr.Destinataire2
        .FactureComplementAdresse = addr.ComplementAdresse
        .FactureAdresseVoie = addr.AdresseVoie
        .FactureDistributionSpeciale = addr.DistributionSpeciale
        .FactureCodePostal = addr.CodePostal
        .FactureCommune = addr.Commune
        .FacturePays = addr.Pays

        'facture non annul�e
        .FactureAnnule = False

        'donn�e � valeur nulle lors d'un calcul OC ou volaille ...
        .NombreBovins = 0
        .NombrePagesLivreBovins = 0
        .AvecNombreBovins = False

        'donn�e valeur nulle lors d'un calcul OC ou Volaille
        .NombreMouvementElectronique = 0
        .NombreMouvementIgnore = 0
        .NombreMouvementPapier = 0
        .AvecRemboursementN98 = False
        .NombreTotalN98 = 0
        .AvecCvoBovins = False
        .UbeVache = 0
        .UbeAutreBovins = 0
        .QuantiteRemise = 0
        .SecteurCL = String.Empty

        .EstAbonneEstElevageBovin = False
        .EstAbonneSiteNeutreBovin = False

        .AvecAbonnementCpb = False
        .AvecForfaitOC = False
        .AvecForfaitElevageGdsOC = False
        .AvecForfaitCvoOC = False
        .AvecNewForfaitCvoOC = False
        .AnneeRecensementOC = Nothing

        .AvecCvoOvinsCaprins = False
        .AvecCvoOvins = False
        .OvinsLaitReproducteurs = 0
        .OvinsViandeReproducteurs = 0
        .OvinsLaitNesAnneePassee = 0
        .OvinsViandeNesAnneePassee = 0
        .OvinsEngraissesAnneePassee = 0
        .AvecCvoCaprins = False
        .CaprinsLaitReproducteurs = 0
        .CaprinsViandeReproducteurs = 0
        .CaprinsLaitNesAnneePassee = 0
        .CaprinsViandeNesAnneePassee = 0
        .CaprinsEngraissesAnneePassee = 0
        .EstAbonneEstElevageOvin = False
        .EstAbonneSiteNeutreOvin = False
        .AvecDocumentCirculationOC = False
        .NombreDocumentCirculationOC = 0

        .AvecPartGdsOC = False
        .AvecPartFmseOC = False
      End With

      'forfait �levage volaille selon le type de cotisation
      retCotis.AvecForfaitElevageVolaille = typCotis.AvecForfaitElevageVolaille
      Dim DetailVolaille As DetailCotisationVolailleCollection = misePlace.ToDetailCotisationVolailleCollection(typCotis)

      'd�tail par famille de volailles
      If typCotis.AvecDetailVolaille Then
        For Each detVol As DetailCotisationVolaille In DetailVolaille
          retCotis.DetailVolailles.Add(detVol)
        Next detVol

        'CVO Volaille s'il y a du d�tail
        retCotis.AvecCvoVolaille = (DetailVolaille.Count > 0)
      Else
        retCotis.AvecCvoVolaille = False
      End If

      's'il y a des volailles en coup dur, on renseigne le nombre de caisses (par 1000)
      If typCotis.AvecCaisseCoupDurVolaille And DetailVolaille.QuantiteCaisseCoupDur > 0 Then
        retCotis.AvecCaisseCoupDurVolaille = True
        ' / divides in floating point, so 2500 birds gives 2.5 before it is stored.
        retCotis.NombreCaisseCoupDurVolaille = DetailVolaille.QuantiteCaisseCoupDur / 1000
      Else
        retCotis.AvecCaisseCoupDurVolaille = False
        retCotis.NombreCaisseCoupDurVolaille = 0
      End If

      'calcul des d�comptes automatiques
      retCotis.DeterminerPrelevementAuto(False)

      'tt est OK si on arrive ici ...
      Return retCotis

    End Function

    ''' <summary>
    ''' "O" only when the accounting options at the campaign's first day use Octagri and the
    ''' campaign is after 2021. Otherwise "F". Organisme must not be Nothing.
    ''' </summary>
    Private Shared Function GetTypeFacture(typCotis As TypeCotisation) As String
      If typCotis Is Nothing Then Throw New ArgumentNullException("typCotis")

      If Not typCotis.Organisme.Comptabilite.GetOptions(typCotis.Campagne.PremierJour).UsesOctagri Then
        Return "F"
      Else
        If typCotis.Campagne <= 2021 Then
          Return "F"
        Else
          Return "O"
        End If
      End If

    End Function

#End Region

  End Class

End Namespace
