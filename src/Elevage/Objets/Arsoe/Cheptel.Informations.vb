Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    Partial Public Class Cheptel

        ''' <summary>
        ''' NonSerialized, so a deserialized Cheptel starts with Nothing here and queries again on
        ''' first access.
        ''' </summary>
        <NonSerialized()> Private _InfoCheptel As InfoCheptel

        ''' <summary>Type d'exploitation et adhésion au contrôle laitier, lus une fois.</summary>
        Public ReadOnly Property InfoCheptel As InfoCheptel
            Get
                ' Load always returns an instance, so the cache fills on the first read. Later
                ' reads of the same Cheptel do not query again.
                If _InfoCheptel Is Nothing Then _InfoCheptel = InfoCheptel.Load(Me)
                Return _InfoCheptel
            End Get
        End Property

        Public ReadOnly Property EditionsArsoe As EditionsArsoeCheptel
            Get
                ' A new wrapper on every access. It holds only this herd and reads nothing until
                ' one of its methods is called.
                Return New EditionsArsoeCheptel(Me)
            End Get
        End Property

        ''' <summary>L'unité laitière active du cheptel ce jour ; Nothing s'il n'en a pas.</summary>
        Public ReadOnly Property UniteLaitiereActive As UniteLaitiere
            Get
                ' The search date is Date.Today at the time of the read. Each access runs the
                ' procedure again.
                Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEPTEL_UNITE_LAITIERE_Active",
                    ParametresCheptel().Append(New SqlParameter("@DtRech", Date.Today)).ToArray())
                ' Only the sector number is read here. The lookup of the matching Secteur happens
                ' in the UniteLaitiere constructor.
                Return If(dRow Is Nothing, Nothing, New UniteLaitiere(dRow("NumSecteur").ToString()))
            End Get
        End Property

        ''' <summary>L'adresse de courrier du cheptel, ou son adresse s'il n'en a pas d'autre.</summary>
        Public ReadOnly Property AdresseCourrier As IAdresse
            Get
                Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEPTEL_ADRESSE_COURRIER", ParametresCheptel())
                ' With no separate mailing address row, the herd itself serves as the address
                ' through its own IAdresse implementation.
                Return If(dRow Is Nothing, CType(Me, IAdresse), New AdresseCourrier(dRow))
            End Get
        End Property

        ''' <summary>Le cheptel est abonné ce jour à la notification électronique des bovins ou des ovins.</summary>
        Public ReadOnly Property EstAbonneNotifElec As Boolean
            Get
                ' Loads every subscription active today. Only BOV and OVI count, so a herd
                ' subscribed only to FTP, EEB, EEO, SNB or SNO gives False.
                Dim abos As AboNotifElecCollection = AboNotifElecCollection.LoadActif(Me, DateOnlyHelper.Now)
                Return abos.EstAbonneBovins OrElse abos.EstAbonneOvins
            End Get
        End Property

    End Class

    ''' <summary>Type d'exploitation ("10" = exploitation agricole) et adhésion au contrôle laitier d'un cheptel.</summary>
    Public NotInheritable Class InfoCheptel

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Starts empty, so a herd without an info row gets an empty type, and EstAdherantCL keeps
        ''' its default False.
        ''' </summary>
        Public Property TypeExploitation As String = String.Empty
        Public Property EstAdherantCL As Boolean

        ''' <summary>Sans ligne, un cheptel de type inconnu, non adhérent.</summary>
        Friend Shared Function Load(chept As Cheptel) As InfoCheptel
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CHEPTEL_INFO", chept.ParametresCheptel())
            Dim info As New InfoCheptel
            If dRow IsNot Nothing Then
                info.TypeExploitation = dRow("TypeExploitation").ToString()
                ' The row must hold a non-null EstAdherantCL. CBool accepts bit or numeric values.
                info.EstAdherantCL = CBool(dRow("EstAdherantCL"))
            End If
            Return info
        End Function

    End Class

    ''' <summary>Unité laitière d'un cheptel : son secteur de contrôle laitier.</summary>
    Public NotInheritable Class UniteLaitiere

        Friend Sub New(numSecteur As String)
            Me.NumSecteur = numSecteur
            ' The sector is looked up once at construction. Secteur stays Nothing when GetSecteur
            ' finds no match.
            Secteur = Secteur.GetSecteur(numSecteur)
        End Sub

        Public ReadOnly Property NumSecteur As String
        ''' <summary>Nothing pour un secteur inconnu.</summary>
        Public ReadOnly Property Secteur As Secteur

        Public ReadOnly Property NomControleur As String
            Get
                ' Falls back to an empty string for an unknown sector, so callers can print the
                ' name without a null test.
                Return If(Secteur Is Nothing, String.Empty, Secteur.NomControleur)
            End Get
        End Property

    End Class

    ''' <summary>Adresse de courrier d'un cheptel.</summary>
    Public NotInheritable Class AdresseCourrier
        Implements IAdresse

        Friend Sub New(dRow As DataRow)
            ' Every column goes through ToString, so a DBNull becomes an empty string. The Length
            ' tests in AdresseSeuleFormatted rely on this.
            Destinataire1 = dRow("Destinataire1").ToString()
            Destinataire2 = dRow("Destinataire2").ToString()
            ComplementAdresse = dRow("ComplementAdresse").ToString()
            AdresseVoie = dRow("AdresseVoie").ToString()
            DistributionSpeciale = dRow("DistributionSpeciale").ToString()
            CodePostal = dRow("CodePostal").ToString()
            Commune = dRow("Commune").ToString()
            Pays = dRow("Pays").ToString()
        End Sub

        Public ReadOnly Property Destinataire1 As String Implements IAdresse.Destinataire1
        Public ReadOnly Property Destinataire2 As String Implements IAdresse.Destinataire2
        Public ReadOnly Property ComplementAdresse As String Implements IAdresse.ComplementAdresse
        Public ReadOnly Property AdresseVoie As String Implements IAdresse.AdresseVoie
        Public ReadOnly Property DistributionSpeciale As String Implements IAdresse.DistributionSpeciale
        Public ReadOnly Property CodePostal As String Implements IAdresse.CodePostal
        Public ReadOnly Property Commune As String Implements IAdresse.Commune
        Public ReadOnly Property Pays As String Implements IAdresse.Pays

        Public ReadOnly Property AdresseSeuleFormatted As String Implements IAdresse.AdresseSeuleFormatted
            Get
                ' Empty parts are dropped, not printed as blank lines. With ComplementAdresse
                ' empty and the other two set, the result is two lines: the street line, then the
                ' special distribution.
                Return String.Join(Environment.NewLine, {ComplementAdresse, AdresseVoie, DistributionSpeciale}.Where(Function(l) l.Length > 0))
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
            Get
                ' Trim removes the joining space when one part is empty. A postal code of "67000"
                ' with no commune gives "67000", not "67000 ".
                Return (CodePostal & " " & Commune).Trim()
            End Get
        End Property

    End Class

    ''' <summary>Les éditions Arsoe d'un cheptel.</summary>
    Public NotInheritable Class EditionsArsoeCheptel

        ''' <summary>
        ''' The herd whose parameters every query of this class sends.
        ''' </summary>
        Private ReadOnly _Cheptel As Cheptel

        Friend Sub New(chept As Cheptel)
            _Cheptel = chept
        End Sub

        ''' <summary>
        ''' La dernière édition du livre des bovins de l'année (les provisoires comprises si demandé) ;
        ''' Nothing s'il n'y en a pas.
        ''' </summary>
        Public Function GetLastEditionLivreBovin(annee As Annee, avecProvisoires As Boolean) As HistoArsoeEdit
            ' The herd parameters are followed by the year number and the flag that decides
            ' whether provisional editions count.
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_HISTO_ARSOE_EDIT_LastLivreBovin",
                _Cheptel.ParametresCheptel().Concat({New SqlParameter("@CdAnnee", annee.AnneeNumber), New SqlParameter("@AvecProvisoires", avecProvisoires)}).ToArray())
            ' No matching edition gives Nothing.
            Return If(dRow Is Nothing, Nothing, New HistoArsoeEdit(dRow))
        End Function

    End Class

    ''' <summary>Une édition Arsoe d'un cheptel : date, pages et bovins valides.</summary>
    Public NotInheritable Class HistoArsoeEdit

        Friend Sub New(dRow As DataRow)
            ' The row must hold non-null values in all three columns. CDate and CInt throw on
            ' DBNull.
            DateHeureEdition = CDate(dRow("DtHeureEdition"))
            NombrePages = CInt(dRow("NbPages"))
            NombreBovinsValide = CInt(dRow("NbBovinsValide"))
        End Sub

        Public ReadOnly Property DateHeureEdition As Date
        Public ReadOnly Property NombrePages As Integer
        Public ReadOnly Property NombreBovinsValide As Integer

    End Class

End Namespace
