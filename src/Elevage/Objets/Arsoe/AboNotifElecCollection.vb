Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' Abonnement d'un cheptel à un service de notification électronique : "BOV" bovins, "OVI"
    ''' ovins, "FTP" dépôt de fichiers, "EEB"/"EEO" logiciel Est Élevage bovin/ovin, "SNB"/"SNO" site
    ''' neutre bovin/ovin.
    ''' </summary>
    Public NotInheritable Class AboNotifElec

        Friend Sub New(dRow As DataRow)
            CodeService = dRow("CdService").ToString()
            DateDebut = DateOnlyHelper.FromDB(dRow, "DtDebut")
        End Sub

        Public ReadOnly Property CodeService As String
        Public ReadOnly Property DateDebut As DateOnly

    End Class

    ''' <summary>Abonnements de notification électronique d'un cheptel.</summary>
    Public NotInheritable Class AboNotifElecCollection
        Inherits List(Of AboNotifElec)

        ''' <summary>Les abonnements du cheptel actifs à une date.</summary>
        Public Shared Function LoadActif(chept As Cheptel, dt As DateOnly) As AboNotifElecCollection
            Dim coll As New AboNotifElecCollection
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_ABO_NOTIF_ELEC_Actif",
                    chept.ParametresCheptel().Append(New SqlParameter("@DtRech", dt)).ToArray()).Rows
                coll.Add(New AboNotifElec(dRow))
            Next
            Return coll
        End Function

        ''' <summary>
        ''' Début du plus ancien abonnement bovin du cheptel encore actif à une date ; DateOnly.MinValue
        ''' (Nothing) s'il n'en a pas.
        ''' </summary>
        Public Shared Function DateMinimumActifBovin(chept As Cheptel, dt As DateOnly) As DateOnly
            Dim abos = LoadActif(chept, dt).Where(Function(a) a.CodeService = "BOV")
            Return If(abos.Any(), abos.Min(Function(a) a.DateDebut), Nothing)
        End Function

        Private Function EstAbonne(codeService As String) As Boolean
            Return Me.Any(Function(a) a.CodeService = codeService)
        End Function

        Public ReadOnly Property EstAbonneBovins As Boolean
            Get
                Return EstAbonne("BOV")
            End Get
        End Property

        Public ReadOnly Property EstAbonneOvins As Boolean
            Get
                Return EstAbonne("OVI")
            End Get
        End Property

        Public ReadOnly Property EstAbonneFtp As Boolean
            Get
                Return EstAbonne("FTP")
            End Get
        End Property

        Public ReadOnly Property EstAbonneEstElevageBovin As Boolean
            Get
                Return EstAbonne("EEB")
            End Get
        End Property

        Public ReadOnly Property EstAbonneEstElevageOvin As Boolean
            Get
                Return EstAbonne("EEO")
            End Get
        End Property

        Public ReadOnly Property EstAbonneSiteNeutreBovin As Boolean
            Get
                Return EstAbonne("SNB")
            End Get
        End Property

        Public ReadOnly Property EstAbonneSiteNeutreOvin As Boolean
            Get
                Return EstAbonne("SNO")
            End Get
        End Property

    End Class

End Namespace
