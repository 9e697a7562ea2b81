Imports Microsoft.Data.SqlClient

Namespace InterServices.Objets

    Partial Public Class Organisme

        ''' <summary>Organisme de l'EDE (établissement de l'élevage) : son code commence par "EDE".</summary>
        Public ReadOnly Property EstEde As Boolean
            Get
                Return IdOrganisme.StartsWith("EDE", StringComparison.Ordinal)
            End Get
        End Property

        Public ReadOnly Property Comptabilite As ComptabiliteOrganisme
            Get
                Return New ComptabiliteOrganisme(IdOrganisme)
            End Get
        End Property

    End Class

    ''' <summary>La comptabilité d'un organisme et ses options datées.</summary>
    Public NotInheritable Class ComptabiliteOrganisme

        Private ReadOnly _IdOrganisme As String

        Friend Sub New(idOrganisme As String)
            _IdOrganisme = idOrganisme
        End Sub

        ''' <summary>Les options en vigueur à une date : les dernières commencées ; sans options, aucune.</summary>
        Public Function GetOptions(dt As Date) As OptionsComptabilite
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_ORGANISME_OPTIONS_COMPTA",
                New SqlParameter("@CdOrganisme", _IdOrganisme), New SqlParameter("@DtRech", dt))
            Return New OptionsComptabilite(dRow IsNot Nothing AndAlso CBool(dRow("UsesOctagri")))
        End Function

    End Class

    ''' <summary>Options de comptabilité d'un organisme.</summary>
    Public NotInheritable Class OptionsComptabilite

        Friend Sub New(usesOctagri As Boolean)
            Me.UsesOctagri = usesOctagri
        End Sub

        ''' <summary>Les factures sont tenues dans Octagri.</summary>
        Public ReadOnly Property UsesOctagri As Boolean

    End Class

End Namespace
