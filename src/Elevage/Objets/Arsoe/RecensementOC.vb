Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>Recensement annuel des ovins et caprins d'un cheptel (année BDNI).</summary>
    Public NotInheritable Class RecensementOC

        ''' <summary>
        ''' The constructor is private, so instances come only from LoadMaxAnnee. CdAnnee becomes an
        ''' Annee, and every count goes through CInt, so a DBNull in any of these columns throws an
        ''' InvalidCastException instead of giving zero.
        ''' </summary>
        Private Sub New(dRow As DataRow)
            AnneeBdni = New Annee(CInt(dRow("CdAnnee")))
            OvinsLaitReproducteurs = CInt(dRow("OvinsLaitRepro"))
            OvinsViandeReproducteurs = CInt(dRow("OvinsViandeRepro"))
            OvinsLaitAnneePassee = CInt(dRow("OvinsLaitAnneePassee"))
            OvinsViandeAnneePassee = CInt(dRow("OvinsViandeAnneePassee"))
            ' The fattened-animal columns are named "OvinsEngraisses" and "CaprinsEngraisses" in
            ' the row, without the "AnneePassee" suffix that the properties carry.
            OvinsEngraissesAnneePassee = CInt(dRow("OvinsEngraisses"))
            CaprinsLaitReproducteurs = CInt(dRow("CaprinsLaitRepro"))
            CaprinsViandeReproducteurs = CInt(dRow("CaprinsViandeRepro"))
            CaprinsLaitAnneePassee = CInt(dRow("CaprinsLaitAnneePassee"))
            CaprinsViandeAnneePassee = CInt(dRow("CaprinsViandeAnneePassee"))
            CaprinsEngraissesAnneePassee = CInt(dRow("CaprinsEngraisses"))
        End Sub

        ''' <summary>
        ''' These auto-implemented ReadOnly properties are set only in the constructor, so a loaded
        ''' census never changes afterwards.
        ''' </summary>
        Public ReadOnly Property AnneeBdni As Annee
        Public ReadOnly Property OvinsLaitReproducteurs As Integer
        Public ReadOnly Property OvinsViandeReproducteurs As Integer
        Public ReadOnly Property OvinsLaitAnneePassee As Integer
        Public ReadOnly Property OvinsViandeAnneePassee As Integer
        Public ReadOnly Property OvinsEngraissesAnneePassee As Integer
        Public ReadOnly Property CaprinsLaitReproducteurs As Integer
        Public ReadOnly Property CaprinsViandeReproducteurs As Integer
        Public ReadOnly Property CaprinsLaitAnneePassee As Integer
        Public ReadOnly Property CaprinsViandeAnneePassee As Integer
        Public ReadOnly Property CaprinsEngraissesAnneePassee As Integer

        ''' <summary>
        ''' This total is computed on each read and is not stored. For example, 120 dairy and 30
        ''' meat breeding ewes give 150.
        ''' </summary>
        Public ReadOnly Property TotalOvinsReproducteurs As Integer
            Get
                Return OvinsLaitReproducteurs + OvinsViandeReproducteurs
            End Get
        End Property

        ''' <summary>
        ''' This works the same way as the sheep total. For example, 40 dairy and 5 meat breeding
        ''' goats give 45.
        ''' </summary>
        Public ReadOnly Property TotalCaprinsReproducteurs As Integer
            Get
                Return CaprinsLaitReproducteurs + CaprinsViandeReproducteurs
            End Get
        End Property

        ''' <summary>Le dernier recensement du cheptel ; Nothing s'il n'en a pas.</summary>
        Public Shared Function LoadMaxAnnee(chept As Cheptel) As RecensementOC
            ' Passing Nothing for the year sends DBNull as @CdAnnee, so no upper year bound is
            ' applied.
            Return LoadMaxAnnee(chept, Nothing)
        End Function

        ''' <summary>Le dernier recensement du cheptel jusqu'à une année (toutes si Nothing) ; Nothing s'il n'en a pas.</summary>
        Public Shared Function LoadMaxAnnee(chept As Cheptel, annee As Annee) As RecensementOC
            ' CObj gives both branches of If the type Object, so DBNull.Value and the year number
            ' can share one expression. @CdAnnee is appended after the herd's own parameters.
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_RECENSEMENT_OC_MaxAnnee",
                chept.ParametresCheptel().Append(New SqlParameter("@CdAnnee", If(annee Is Nothing, CObj(DBNull.Value), annee.AnneeNumber))).ToArray())
            Return If(dRow Is Nothing, Nothing, New RecensementOC(dRow))
        End Function

    End Class

End Namespace
