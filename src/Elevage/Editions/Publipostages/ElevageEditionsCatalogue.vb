Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Editions.Publipostages

    ''' <summary>
    ''' The edition templates of the livestock module (table ede.EDI_MODELE): one by id, or those of
    ''' a year and organisme offered in a mode (mass, one-off, reminder, reply).
    ''' </summary>
    Public NotInheritable Class ElevageEditionsCatalogue

        ''' <summary>
        ''' Instances come only from NewInstance. The catalogue keeps no state: each call opens a
        ''' new EDE worker.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function NewInstance() As ElevageEditionsCatalogue
            Return New ElevageEditionsCatalogue()
        End Function

        ''' <summary>The template, or Nothing for an unknown id.</summary>
        Public Function GetEdition(idEdition As Int32) As ElevageModeleEdition
            ' One row from the stored procedure for @IdEdition. No row gives Nothing, not an
            ' exception.
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_EDI_MODELE", New SqlParameter("@IdEdition", idEdition))
            Return If(dRow Is Nothing, Nothing, New ElevageModeleEdition(New CapaciteEdition(dRow)))
        End Function

        ''' <summary>The templates of the organisme that cover the year and are offered in one of the modes asked.</summary>
        Public Function GetEditions(an As Annee, idOrganisme As String, masse As Boolean, ponctuelle As Boolean, relance As Boolean, reponse As Boolean) As ElevageModeleEditionCollection
            ' The year is required; idOrganisme and the mode flags are passed to the procedure as
            ' given.
            ArgumentNullException.ThrowIfNull(an)
            Dim dt As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_EDI_MODELE",
                New SqlParameter("@Annee", an.AnneeNumber), New SqlParameter("@CdOrganisme", idOrganisme),
                New SqlParameter("@Masse", masse), New SqlParameter("@Ponctuelle", ponctuelle),
                New SqlParameter("@Relance", relance), New SqlParameter("@Reponse", reponse))
            ' A missing table gives Nothing, while an empty table gives an empty collection, so
            ' callers must handle both.
            If dt Is Nothing Then Return Nothing
            ' Each row becomes one template. An error in any row's CapaciteEdition constructor
            ' makes the whole call fail.
            Return New ElevageModeleEditionCollection(From dRow As DataRow In dt.Rows Select New ElevageModeleEdition(New CapaciteEdition(dRow)))
        End Function

        ''' <summary>A template as read from its row.</summary>
        Private NotInheritable Class CapaciteEdition
            Implements IElevageCapaciteEdition

            Public Sub New(dRow As DataRow)
                Id = CInt(dRow("IdEdition"))
                Titre = dRow("Titre").ToString()
                ShowInList = CBool(dRow("ShowInList"))
                ' With throwOnError True, a type name that cannot be resolved throws instead of
                ' leaving Nothing.
                TypePublipostage = Type.GetType(dRow("TypePublipostage").ToString(), True)
                ' The stored number is converted without a range check, so a value outside
                ' TypeDocEdit is kept as is.
                TypeDocument = CType(dRow("TypeDocument"), TypeDocEdit)
                CodeOrganisme = dRow("CdOrganisme").ToString()
                ' A null AnneeFin means the template is still open, so it runs to the current
                ' year.
                Dim fin As Integer = If(dRow.IsNull("AnneeFin"), Date.Today.Year, CInt(dRow("AnneeFin")))
                ' Builds every year from AnneeDebut to fin. For example, AnneeDebut 2022 with fin
                ' 2025 gives a count of 4, so 2022 to 2025. If fin comes before the start, say
                ' 2025 to 2023, the count would be -1; Math.Max turns it into 0, giving an empty
                ' collection instead of an exception from Enumerable.Range.
                Annees = New AnneeCollection(From n As Integer In Enumerable.Range(CInt(dRow("AnneeDebut")), Math.Max(0, fin - CInt(dRow("AnneeDebut")) + 1)) Select New Annee(n))
            End Sub

            ''' <summary>
            ''' All values are fixed when the row is read; none of these properties can change
            ''' afterwards.
            ''' </summary>
            Public ReadOnly Property Id As Integer Implements IElevageCapaciteEdition.Id
            Public ReadOnly Property Titre As String Implements IElevageCapaciteEdition.Titre
            Public ReadOnly Property ShowInList As Boolean Implements IElevageCapaciteEdition.ShowInList
            Public ReadOnly Property TypePublipostage As Type Implements IElevageCapaciteEdition.TypePublipostage
            Public ReadOnly Property TypeDocument As TypeDocEdit Implements IElevageCapaciteEdition.TypeDocument
            Public ReadOnly Property CodeOrganisme As String Implements IElevageCapaciteEdition.CodeOrganisme
            Public ReadOnly Property Annees As AnneeCollection Implements IElevageCapaciteEdition.Annees

        End Class

    End Class

End Namespace
