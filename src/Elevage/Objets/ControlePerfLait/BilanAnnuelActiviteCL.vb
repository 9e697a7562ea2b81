' Builds a year-long, month-by-month summary of one controller's activity durations from
' individual monthly activity records. Records come in through Load, FillFromDatabase, either Add
' overload or the + operators. Each accepted record's duration is merged into a per-month
' dictionary. Recalcul then rebuilds three derived dictionaries from it: the running cumulative
' duration, the monthly balance against a theoretical duration, and the running cumulative
' balance. The theoretical duration comes from a reference working-day length and an activity rate
' looked up for each month. The _BLockRecalcul flag lets batch loading add many records and
' recalculate once at the end, while the month-named properties read the four dictionaries and
' return Nothing for months that have no entry.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Imports Lordaren.Elevage.Objets.Belterex

Namespace Elevage.Objets.ControlePerfLait

    ''' <summary>
    ''' Récapitulation mensuelle de l'activité réalisée par un contrôleur laitier au titre d'une année donnée.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class BilanAnnuelActiviteCL
        Inherits BaseEntity
        Implements ICopyable(Of BilanAnnuelActiviteCL)

#Region "Attributes"

        ''' <summary>
        ''' The controller; the public constructor rejects Nothing, and IdentiteEntiteMetier,
        ''' NumeroControleur and NumeroSecteur dereference it without a null check.
        ''' </summary>
        Private _Controleur As Secteur
        ''' <summary>
        ''' Year the summary covers; Add rejects records of any other year, and Recalcul builds each
        ''' month's Mois from its AnneeNumber.
        ''' </summary>
        Private _Annee As Annee
        ''' <summary>
        ''' Recorded duration per month, the only dictionary fed by Add(bilan); the three other
        ''' dictionaries are rebuilt from this one by Recalcul.
        ''' </summary>
        Private _BilansDuree As BilanMensuelActiviteCLDictionnary
        ''' <summary>
        ''' Running total of recorded durations, keyed by month plus a NomMois.Annee entry; a month
        ''' gets an entry only once the running total is above zero.
        ''' </summary>
        Private _BilansCumul As BilanMensuelActiviteCLDictionnary
        ''' <summary>
        ''' Per-month balance, recorded minus theoretical duration, for each month that Recalcul
        ''' processes; skipped months have no entry.
        ''' </summary>
        Private _BilansSolde As BilanMensuelActiviteCLDictionnary
        ''' <summary>
        ''' Running total of monthly balances, keyed by month plus NomMois.Annee; an entry is
        ''' written only while that running total is non-zero.
        ''' </summary>
        Private _BilansCumulSolde As BilanMensuelActiviteCLDictionnary
        ''' <summary>
        ''' When True, records for the month whose Situation is MoisCourant are ignored by Add, and
        ''' Recalcul leaves that month out of every dictionary and running total.
        ''' </summary>
        Private _SansMoisCourant As Boolean
        ''' <summary>
        ''' While True, Recalcul returns at once without touching the derived dictionaries; batch
        ''' adds raise it so the rebuild happens a single time at the end.
        ''' </summary>
        Private _BLockRecalcul As Boolean
        ' Zone
        Private _Zone As ZoneCL

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Starts with four empty dictionaries and recalculation unlocked; no totals exist until
        ''' records are added.
        ''' </summary>
        Public Sub New(sect As Secteur, an As Annee, sansMoisCourant As Boolean)
            ArgumentNullException.ThrowIfNull(sect)
            ArgumentNullException.ThrowIfNull(an)
            _Controleur = sect
            _Annee = an
            _BilansDuree = New BilanMensuelActiviteCLDictionnary()
            _BilansCumul = New BilanMensuelActiviteCLDictionnary()
            _BilansSolde = New BilanMensuelActiviteCLDictionnary()
            _BilansCumulSolde = New BilanMensuelActiviteCLDictionnary()
            _SansMoisCourant = sansMoisCourant
            _BLockRecalcul = False
        End Sub

        ''' <summary>
        ''' Only chains to the base constructor; the fields of this class are restored by
        ''' InternalDeserializeOwnedData, not here.
        ''' </summary>
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo,
                                           context As Runtime.Serialization.StreamingContext)
            ' Adds nothing beyond the base call; the owned fields are written by
            ' InternalSerializeOwnedData.
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "BaseEntity"

        ''' <summary>
        ''' Writes the fields in a fixed order that InternalDeserializeOwnedData reads back in the
        ''' same order, so adding, removing or reordering a field must be done in both methods
        ''' together, otherwise every later value lands in the wrong field.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer)
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                .WriteObject(_Controleur)
                .WriteObject(_Annee)
                .WriteObject(_BilansDuree)
                .WriteObject(_BilansCumul)
                .WriteObject(_BilansSolde)
                .WriteObject(_BilansCumulSolde)
                .Write(_SansMoisCourant)
                .Write(_BLockRecalcul)
                .WriteObject(_Zone)
            End With
        End Sub

        ''' <summary>
        ''' Mirrors the write order exactly; the derived dictionaries and the lock flag are restored
        ''' as stored, not recomputed through Recalcul.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader)
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _Controleur = CType(.ReadObject(), Secteur)
                _Annee = CType(.ReadObject(), Annee)
                _BilansDuree = CType(.ReadObject(), BilanMensuelActiviteCLDictionnary)
                _BilansCumul = CType(.ReadObject(), BilanMensuelActiviteCLDictionnary)
                _BilansSolde = CType(.ReadObject(), BilanMensuelActiviteCLDictionnary)
                _BilansCumulSolde = CType(.ReadObject(), BilanMensuelActiviteCLDictionnary)
                _SansMoisCourant = .ReadBoolean()
                _BLockRecalcul = .ReadBoolean()
                _Zone = CType(.ReadObject(), ZoneCL)
            End With
        End Sub

        Public Function Copy() As BilanAnnuelActiviteCL Implements ICopyable(Of BilanAnnuelActiviteCL).Copy
            ' Delegates to the base CopyCore and casts its result back to this type.
            Return CType(CopyCore(), BilanAnnuelActiviteCL)
        End Function

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                ' Joins controller number and year with a dash, so controller "1234" for year 2023
                ' gives "1234-2023".
                Return "{0}-{1}".ToFormatInvariant(_Controleur.NumeroControleur, _Annee.AnneeNumber)
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Bilan annuel d'activité CL"
            End Get
        End Property

        Public ReadOnly Property NumeroControleur() As String
            Get
                Return _Controleur.NumeroControleur
            End Get
        End Property

        Public ReadOnly Property NumeroSecteur() As String
            Get
                Return _Controleur.NumeroSecteur
            End Get
        End Property

        Public ReadOnly Property Controleur() As Secteur
            Get
                Return _Controleur
            End Get
        End Property

        Public ReadOnly Property NomControleur() As String
            Get
                If _Controleur IsNot Nothing Then
                    Return _Controleur.NomControleur
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property NomControleurComplet() As String
            Get
                If _Controleur IsNot Nothing Then
                    Return _Controleur.NomControleurComplet
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ' Zone
        Public ReadOnly Property Zone() As ZoneCL
            Get
                ' Loads the zone lazily on first read, and again whenever the cached zone has
                ' IdZoneCL 0, looking it up through the sector number; with no agent zone found it
                ' falls back to ZoneCL.EmptyZone, and the result is cached in _Zone, which is also
                ' serialized.
                If _Zone Is Nothing OrElse _Zone.IdZoneCL = 0 Then
                    Dim agentZone = AgentZoneCL.Load(NumeroSecteur)
                    If agentZone Is Nothing Then
                        _Zone = ZoneCL.EmptyZone
                    Else
                        _Zone = agentZone.Zone
                    End If
                End If
                Return _Zone
            End Get
        End Property

        Public ReadOnly Property ZoneLibelle() As String
            Get
                ' Goes through the Zone property, so reading the label can trigger the database
                ' lookup.
                Return Zone.Libelle
            End Get
        End Property

        Public ReadOnly Property Annee() As Annee
            Get
                Return _Annee
            End Get
        End Property

        ''' <summary>
        ''' Each of the twelve month properties of this group returns that month's recorded
        ''' duration, or Nothing when no accepted record covered the month.
        ''' </summary>
        Public ReadOnly Property JanvierDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Janvier) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Janvier)
                End If
            End Get
        End Property

        Public ReadOnly Property FevrierDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Fevrier) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Fevrier)
                End If
            End Get
        End Property

        Public ReadOnly Property MarsDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Mars) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Mars)
                End If
            End Get
        End Property

        Public ReadOnly Property AvrilDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Avril) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Avril)
                End If
            End Get
        End Property

        Public ReadOnly Property MaiDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Mai) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Mai)
                End If
            End Get
        End Property

        Public ReadOnly Property JuinDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Juin) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Juin)
                End If
            End Get
        End Property

        Public ReadOnly Property JuilletDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Juillet) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Juillet)
                End If
            End Get
        End Property

        Public ReadOnly Property AoutDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Aout) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Aout)
                End If
            End Get
        End Property

        Public ReadOnly Property SeptembreDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Septembre) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Septembre)
                End If
            End Get
        End Property

        Public ReadOnly Property OctobreDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Octobre) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Octobre)
                End If
            End Get
        End Property

        Public ReadOnly Property NovembreDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Novembre) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Novembre)
                End If
            End Get
        End Property

        Public ReadOnly Property DecembreDuree() As DureeActiviteCL
            Get
                If _BilansDuree.ContainsKey(NomMois.Decembre) = False Then
                    Return Nothing
                Else
                    Return _BilansDuree(NomMois.Decembre)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sums the entries each time it is read through Total, so it never returns Nothing; with
        ''' no records it gives a zero duration.
        ''' </summary>
        Public ReadOnly Property AnneeDuree() As DureeActiviteCL
            Get
                Return _BilansDuree.Total
            End Get
        End Property

        ''' <summary>
        ''' The Cumul month properties return the running total as of that month, or Nothing when
        ''' the month was skipped by Recalcul or the running total was not yet above zero.
        ''' </summary>
        Public ReadOnly Property JanvierCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Janvier) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Janvier)
                End If
            End Get
        End Property

        Public ReadOnly Property FevrierCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Fevrier) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Fevrier)
                End If
            End Get
        End Property

        Public ReadOnly Property MarsCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Mars) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Mars)
                End If
            End Get
        End Property

        Public ReadOnly Property AvrilCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Avril) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Avril)
                End If
            End Get
        End Property

        Public ReadOnly Property MaiCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Mai) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Mai)
                End If
            End Get
        End Property

        Public ReadOnly Property JuinCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Juin) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Juin)
                End If
            End Get
        End Property

        Public ReadOnly Property JuilletCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Juillet) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Juillet)
                End If
            End Get
        End Property

        Public ReadOnly Property AoutCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Aout) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Aout)
                End If
            End Get
        End Property

        Public ReadOnly Property SeptembreCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Septembre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Septembre)
                End If
            End Get
        End Property

        Public ReadOnly Property OctobreCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Octobre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Octobre)
                End If
            End Get
        End Property

        Public ReadOnly Property NovembreCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Novembre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Novembre)
                End If
            End Get
        End Property

        Public ReadOnly Property DecembreCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Decembre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Decembre)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the stored NomMois.Annee entry, which Recalcul writes only when the yearly total
        ''' is above zero, so unlike AnneeDuree this can return Nothing.
        ''' </summary>
        Public ReadOnly Property AnneeCumul() As DureeActiviteCL
            Get
                If _BilansCumul.ContainsKey(NomMois.Annee) = False Then
                    Return Nothing
                Else
                    Return _BilansCumul(NomMois.Annee)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The Solde month properties return recorded minus theoretical duration, negative when the
        ''' controller worked less than expected; months with a zero activity rate, and skipped
        ''' current months, give Nothing.
        ''' </summary>
        Public ReadOnly Property JanvierSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Janvier) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Janvier)
                End If
            End Get
        End Property

        Public ReadOnly Property FevrierSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Fevrier) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Fevrier)
                End If
            End Get
        End Property

        Public ReadOnly Property MarsSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Mars) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Mars)
                End If
            End Get
        End Property

        Public ReadOnly Property AvrilSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Avril) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Avril)
                End If
            End Get
        End Property

        Public ReadOnly Property MaiSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Mai) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Mai)
                End If
            End Get
        End Property

        Public ReadOnly Property JuinSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Juin) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Juin)
                End If
            End Get
        End Property

        Public ReadOnly Property JuilletSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Juillet) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Juillet)
                End If
            End Get
        End Property

        Public ReadOnly Property AoutSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Aout) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Aout)
                End If
            End Get
        End Property

        Public ReadOnly Property SeptembreSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Septembre) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Septembre)
                End If
            End Get
        End Property

        Public ReadOnly Property OctobreSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Octobre) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Octobre)
                End If
            End Get
        End Property

        Public ReadOnly Property NovembreSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Novembre) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Novembre)
                End If
            End Get
        End Property

        Public ReadOnly Property DecembreSolde() As DureeActiviteCL
            Get
                If _BilansSolde.ContainsKey(NomMois.Decembre) = False Then
                    Return Nothing
                Else
                    Return _BilansSolde(NomMois.Decembre)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sums the monthly balances present through Total; months that were skipped add nothing,
        ''' and an empty dictionary gives zero.
        ''' </summary>
        Public ReadOnly Property AnneeSolde() As DureeActiviteCL
            Get
                Return _BilansSolde.Total
            End Get
        End Property

        ''' <summary>
        ''' The CumulSolde month properties return the running balance up to that month, or Nothing
        ''' when the month was skipped or the running balance was exactly zero there.
        ''' </summary>
        Public ReadOnly Property JanvierCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Janvier) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Janvier)
                End If
            End Get
        End Property

        Public ReadOnly Property FevrierCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Fevrier) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Fevrier)
                End If
            End Get
        End Property

        Public ReadOnly Property MarsCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Mars) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Mars)
                End If
            End Get
        End Property

        Public ReadOnly Property AvrilCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Avril) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Avril)
                End If
            End Get
        End Property

        Public ReadOnly Property MaiCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Mai) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Mai)
                End If
            End Get
        End Property

        Public ReadOnly Property JuinCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Juin) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Juin)
                End If
            End Get
        End Property

        Public ReadOnly Property JuilletCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Juillet) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Juillet)
                End If
            End Get
        End Property

        Public ReadOnly Property AoutCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Aout) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Aout)
                End If
            End Get
        End Property

        Public ReadOnly Property SeptembreCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Septembre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Septembre)
                End If
            End Get
        End Property

        Public ReadOnly Property OctobreCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Octobre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Octobre)
                End If
            End Get
        End Property

        Public ReadOnly Property NovembreCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Novembre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Novembre)
                End If
            End Get
        End Property

        Public ReadOnly Property DecembreCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Decembre) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Decembre)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the balances of all processed months sum exactly to zero, as well as when
        ''' no month was processed.
        ''' </summary>
        Public ReadOnly Property AnneeCumulSolde() As DureeActiviteCL
            Get
                If _BilansCumulSolde.ContainsKey(NomMois.Annee) = False Then
                    Return Nothing
                Else
                    Return _BilansCumulSolde(NomMois.Annee)
                End If
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Charge depuis la base de données le bilan d'activité réalisé au titre d'une année par un contrôleur laitier.
        ''' </summary>
        ''' <param name="controleur">Contrôleur pour lequel on cherche le bilan d'activité annuel.</param>
        ''' <param name="an">Annee au titre de laquelle on cherche le bilan d'activité annuel.</param>
        ''' <param name="sansMoisCourant">Option de calcul sans tenir compte du mois courant en cours.</param>
        ''' <returns>Bilan d'activité réalisé par le contrôleur laitier à chacun des mois de l'année donnée.</returns>
        Public Shared Function Load(controleur As Secteur, an As Annee, sansMoisCourant As Boolean) As BilanAnnuelActiviteCL
            ' Both arguments are checked in each public overload, so InternalLoad, which both
            ' share, can assume them set.
            ArgumentNullException.ThrowIfNull(controleur)
            ArgumentNullException.ThrowIfNull(an)

            Return InternalLoad(controleur, an, sansMoisCourant, Nothing)
        End Function

        ''' <summary>
        ''' Charge depuis la base de données le bilan d'activité réalisé au titre d'une année par un contrôleur laitier.
        ''' </summary>
        ''' <param name="controleur">Contrôleur pour lequel on cherche le bilan d'activité annuel.</param>
        ''' <param name="an">Annee au titre de laquelle on cherche le bilan d'activité annuel.</param>
        ''' <param name="sansMoisCourant">Option de calcul sans tenir compte du mois courant en cours.</param>
        ''' <param name="handler">Handler de suivi de l'avancement des opérations de chargement des données.</param>
        ''' <returns>Bilan d'activité réalisé par le contrôleur laitier à chacun des mois de l'année donnée.</returns>
        Public Shared Function Load(controleur As Secteur, an As Annee, sansMoisCourant As Boolean,
                                    handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BilanAnnuelActiviteCL
            ArgumentNullException.ThrowIfNull(controleur)
            ArgumentNullException.ThrowIfNull(an)

            Return InternalLoad(controleur, an, sansMoisCourant, handler)
        End Function

        ''' <summary>
        ''' Charge depuis la base de données le bilan d'activité réalisé au titre d'une année par un contrôleur laitier.
        ''' </summary>
        ''' <param name="controleur">Contrôleur pour lequel on cherche le bilan d'activité annuel.</param>
        ''' <param name="an">Année au titre de laquelle on cherche le bilan d'activité annuel.</param>
        ''' <param name="sansMoisCourant">Option de calcul sans tenir compte du mois courant en cours.</param>
        ''' <param name="handler">Handler de suivi de l'avancement des opérations de chargement des données.</param>
        ''' <returns>Bilan d'activité réalisé par le contrôleur laitier à chacun des mois de l'année donnée.</returns>
        Private Shared Function InternalLoad(controleur As Secteur, an As Annee, sansMoisCourant As Boolean,
                                             handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BilanAnnuelActiviteCL
            ' The collection load decides the outcome: Nothing gives Nothing, an empty collection
            ' gives an empty summary, and otherwise each record is added.
            Dim bilans = BilanActiviteCLCollection.Load(controleur, an, handler)
            If bilans Is Nothing Then
                Return Nothing
            Else
                If bilans.Count = 0 Then
                    Return New BilanAnnuelActiviteCL(controleur, an, sansMoisCourant)
                Else
                    Dim retour As New BilanAnnuelActiviteCL(controleur, an, sansMoisCourant)
                    ' The lock is not raised here, so every Add runs a full Recalcul; since
                    ' Recalcul rebuilds everything from _BilansDuree, the final state equals that
                    ' of a single rebuild.
                    For Each bilan In bilans
                        retour.Add(bilan)
                    Next
                    Return retour
                End If
            End If
        End Function

#End Region

#Region "Methods"

        Public Sub FillFromDatabase()
            ' Records are added on top of what the instance already holds, so calling this on a
            ' filled instance adds the same month durations again.
            Dim bilans = BilanActiviteCLCollection.Load(Controleur, Annee)
            If bilans IsNot Nothing Then
                ' Suppresses the Recalcul that each Add would trigger; the single rebuild happens
                ' once the loop ends.
                _BLockRecalcul = True
                For Each bil In bilans
                    Add(bil)
                Next
                _BLockRecalcul = False
                Recalcul()
            End If
        End Sub

        Public Overloads Sub Add(bilans As BilanActiviteCLCollection)
            ' A Nothing or empty collection leaves the summary unchanged and skips Recalcul.
            If bilans IsNot Nothing AndAlso bilans.Count <> 0 Then
                _BLockRecalcul = True
                Try
                    For Each bilan In bilans
                        Add(bilan)
                    Next
                Finally
                    ' Releasing the lock in Finally keeps later Add calls recalculating even when
                    ' a record is rejected; records added before the rejected one remain in
                    ' _BilansDuree.
                    _BLockRecalcul = False
                End Try
                ' Not reached when an Add throws, so after a rejected record the derived
                ' dictionaries lag behind _BilansDuree until the next Recalcul.
                Recalcul()
            End If
        End Sub

        Public Overloads Sub Add(bilan As BilanActiviteCL)
            ArgumentNullException.ThrowIfNull(bilan)
            ' Uses the <> operators of Secteur and Annee; a record for another controller or year
            ' throws before anything is changed.
            If bilan.Secteur <> _Controleur Then
                Throw New InvalidOperationException(
                    "Le bilan d'activité CL à intégrer dans le ce bilan annuel " &
                    "ne correspond pas au même contrôleur.")
            End If
            If bilan.Annee <> _Annee Then
                Throw New InvalidOperationException(
                    "Le bilan d'activité CL à intégrer dans le ce bilan annuel " &
                    "ne correspond pas à la même année.")
            End If
            ' Every record is accepted unless the option is set and the record's month is the
            ' current one; a filtered record is dropped silently, with no exception and no
            ' Recalcul.
            If _SansMoisCourant = False OrElse
               bilan.Mois.Situation <> SituationTemporelle.MoisCourant Then
                ' Several records for the same month are summed into one entry.
                If _BilansDuree.ContainsKey(bilan.NumeroMois) Then
                    _BilansDuree(bilan.NumeroMois).Add(bilan.DureeActivite)
                Else
                    ' The first record of a month stores the result of Copy(), so later Add calls
                    ' on that entry act on the stored object rather than on the record's own
                    ' DureeActivite.
                    _BilansDuree.Add(bilan.NumeroMois, bilan.DureeActivite.Copy())
                End If
                ' Rebuilds after every accepted record unless a batch add has raised the lock.
                Recalcul()
            End If
        End Sub

        Public Sub Recalcul()
            ' Under the lock nothing at all is done, including the reset of the derived
            ' dictionaries.
            If _BLockRecalcul = False Then
                ' The derived dictionaries are replaced, not cleared, so results from a previous
                ' rebuild never mix with the new ones.
                _BilansCumul = New BilanMensuelActiviteCLDictionnary()
                _BilansSolde = New BilanMensuelActiviteCLDictionnary()
                _BilansCumulSolde = New BilanMensuelActiviteCLDictionnary()
                ' Both running totals start at zero and are carried from January to December;
                ' months skipped below leave them unchanged.
                Dim cumulDureeTotale As New DureeActiviteCL(0)
                Dim cumulSoldeTotal As New DureeActiviteCL(0)
                For numMois = 1 To 12
                    ' Each month of the summary's year is processed in calendar order, which the
                    ' running totals depend on.
                    Dim mois As New Mois(_Annee.AnneeNumber, numMois)
                    Dim _TpsTravailJour As Integer = 0 'Minutes d'une journée de travail
                    ' The reference working-day length is looked up for the month's first day, so
                    ' a reference change takes effect from the next whole month.
                    Dim _RefTpsTravailJour As RefTpsTravailJour = RefTpsTravailJour.Load(mois.PremierJour)
                    ' The reference day length is stored in seconds and divided by 60, so
                    ' _TpsTravailJour holds minutes. CInt rounds half to even,
                    ' so 25230 s gives 420.5, which becomes 420. With no reference it stays 0,
                    ' theoretical time is 0 and the whole recorded duration becomes balance.
                    If _RefTpsTravailJour IsNot Nothing Then _
                        _TpsTravailJour = CInt(_RefTpsTravailJour.TpsTravailJour.DureeTotaleSecondes / 60)
                    ' Taux de temps de travail pour les agents de terrain pour l'année en cours au bureau où travail le controleur CL
                    Dim tauxActivite = TauxActiviteAgentCL.LoadDateRech("E670", Controleur, DateOnly.FromDateTime(mois.PremierJour))
                    ' The rate defaults to 0 when none is found for the controller at the month's
                    ' first day, and a zero rate skips the month entirely: no cumulative, balance
                    ' or cumulative-balance entry, and nothing added to either running total.
                    Dim _TauxActiviteAgent As Double = 0
                    If Not tauxActivite Is Nothing Then _TauxActiviteAgent = tauxActivite.TauxActivite
                    If _TauxActiviteAgent <> 0 Then
                        ' Durée théorique d'activité
                        Dim nbJoursOuvres As Integer = mois.NombreJoursOuvres
                        ' Theoretical duration is working days × day minutes × rate, truncated
                        ' through CInt; for example 21 days × 420 minutes × 0.75 gives 6615.
                        Dim dureeTheorique As New DureeActiviteCL(CInt(nbJoursOuvres * _TpsTravailJour * _TauxActiviteAgent))
                        ' Months whose Situation is MoisCourantSansRecul are always skipped,
                        ' whatever the _SansMoisCourant option says.
                        If mois.Situation <> SituationTemporelle.MoisCourantSansRecul Then
                            ' The current month is skipped only when the option is set; without
                            ' it, that month's balance counts even if the month is not over yet.
                            If _SansMoisCourant = False OrElse
                               mois.Situation <> SituationTemporelle.MoisCourant Then
                                Dim dureeMois As DureeActiviteCL = Nothing
                                ' A month without any accepted record keeps dureeMois at Nothing,
                                ' which is then treated as zero work.
                                If _BilansDuree.ContainsKey(mois.NumeroMois) Then
                                    dureeMois = _BilansDuree(mois.NumeroMois)
                                End If
                                If dureeMois IsNot Nothing Then
                                    cumulDureeTotale += dureeMois
                                End If
                                ' The cumulative entry appears only once the running total is
                                ' positive, so leading months without activity have no cumulative
                                ' value; for example records in March only give entries from March
                                ' onwards.
                                If cumulDureeTotale.DureeTotaleSecondes > 0 Then
                                    _BilansCumul.Add(mois.NumeroMois, cumulDureeTotale)
                                End If
                                Dim soldeMois As DureeActiviteCL
                                If dureeMois IsNot Nothing Then
                                    ' For example 7000 recorded against 6615 theoretical gives a
                                    ' balance of +385.
                                    soldeMois = dureeMois - dureeTheorique
                                Else
                                    ' A month with a non-zero rate but no record gets a negative
                                    ' balance equal to its full theoretical duration, for example
                                    ' -6615.
                                    soldeMois = New DureeActiviteCL(0) - dureeTheorique
                                End If
                                _BilansSolde.Add(mois.NumeroMois, soldeMois)
                                cumulSoldeTotal += soldeMois
                                ' The running balance can return to exactly zero, for example +385
                                ' followed by -385, and that month then has no cumulative-balance
                                ' entry.
                                If cumulSoldeTotal.DureeTotaleSecondes <> 0 Then
                                    _BilansCumulSolde.Add(mois.NumeroMois, cumulSoldeTotal)
                                End If
                            End If
                        End If
                    End If
                Next
                ' The yearly entries hold the running totals after the last processed month and
                ' follow the same positive and non-zero rules as the monthly ones.
                If cumulDureeTotale.DureeTotaleSecondes > 0 Then
                    _BilansCumul.Add(NomMois.Annee, cumulDureeTotale)
                End If
                If cumulSoldeTotal.DureeTotaleSecondes <> 0 Then
                    _BilansCumulSolde.Add(NomMois.Annee, cumulSoldeTotal)
                End If
            End If
        End Sub

#End Region

#Region "Operators"

        ''' <summary>
        ''' Adds the record into the left operand and returns that same instance, so a + b changes a
        ''' instead of building a new summary; a Nothing record returns it unchanged.
        ''' </summary>
        Public Overloads Shared Operator +(bilAn As BilanAnnuelActiviteCL, bil As BilanActiviteCL) As BilanAnnuelActiviteCL
            If bilAn Is Nothing Then
                Return Nothing
            ElseIf bil Is Nothing Then
                Return bilAn
            Else
                bilAn.Add(bil)
                Return bilAn
            End If
        End Operator

        ''' <summary>
        ''' Goes through the collection Add, so the whole collection is merged with a single
        ''' Recalcul; a Nothing or empty collection returns the left operand untouched.
        ''' </summary>
        Public Overloads Shared Operator +(bilAn As BilanAnnuelActiviteCL, bilans As BilanActiviteCLCollection) As BilanAnnuelActiviteCL
            If bilAn Is Nothing Then
                Return Nothing
            ElseIf bilans Is Nothing OrElse bilans.Count = 0 Then
                Return bilAn
            Else
                bilAn.Add(bilans)
                Return bilAn
            End If
        End Operator

#End Region

#Region "Dictionnary"

        ''' <summary>
        ''' Maps NomMois keys, the twelve months plus NomMois.Annee for the yearly cumulative
        ''' entries, to activity durations.
        ''' </summary>
        <Serializable>
        Private NotInheritable Class BilanMensuelActiviteCLDictionnary
            Inherits Dictionary(Of NomMois, DureeActiviteCL)

            Public ReadOnly Property Total() As DureeActiviteCL
                Get
                    ' Starts from a zero duration and adds every value present, so an empty
                    ' dictionary gives zero; the cumulative dictionaries are not summed this way
                    ' because their entries are already running totals.
                    Dim _total As New DureeActiviteCL(0)
                    For Each dura In Values
                        _total += dura
                    Next
                    Return _total
                End Get
            End Property

        End Class

#End Region

    End Class

End Namespace
