' Loads herd rows from an Excel sheet into ImportCalculUbe entities, and deletes stored UBE
' calculations. ImportCalculUbeCollection.Load asks the user which OLE DB driver to use, reads the
' whole sheet into a DataTable and fills the collection from it. FillEntityFromDataRow maps each
' named column to a setter on BaseCalculUbe: herd number, contributions per species, day counts
' and UBE values. Imported entities cannot be reloaded from a row, and their year is fixed during
' the fill unless a caller sets Annee afterwards.
Imports GallaTor.Objets.Core

Imports GallaTor.Extensions.StringExtensions
Imports GallaTor.Data
Imports GallaTor.Data.Common
Imports GallaTor.UI.Core

Imports System.Runtime.Serialization
Imports Microsoft.Data.SqlClient
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Objets.Statistiques

    ''' <summary>Décrit le calcul de l'UBE.</summary>
    <Serializable()>
    Public NotInheritable Class ImportCalculUbe

        Inherits BaseCalculUbe

        Implements GallaTor.Objets.Core.ICopyable(Of ImportCalculUbe)

        ''' <summary>
        ''' Private, so outside this class no entity can be built from a row; the True flag is
        ''' passed straight to the base constructor.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Int32)
            MyBase.New(dRow, rowPosition, True)
        End Sub

        ''' <summary>
        ''' Deserialization constructor; all state is restored by the base class.
        ''' </summary>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' l'audace de cette ligne de code sera-t-elle un jour utilisée ?
        ''' </summary>
        <System.Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As StreamingContext)

            ' The class adds no fields of its own, so serialization only forwards to the base.
            MyBase.GetObjectData(info, context)

        End Sub


        Public Function Copy() As ImportCalculUbe Implements GallaTor.Objets.Core.ICopyable(Of ImportCalculUbe).Copy
            ' Casts the base copy back to this type to satisfy ICopyable(Of ImportCalculUbe).
            Return DirectCast(CopyCore(), ImportCalculUbe)
        End Function

        Protected Overrides ReadOnly Property ReloadDataRow As System.Data.DataRow
            Get
                ' The getter only calls ThrowNoReloadSupportException; the Nothing return just
                ' completes the getter's signature.
                ThrowNoReloadSupportException()
                Return Nothing
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Int32)
            ' Each column is read only when its cell is not DBNull, so an empty cell leaves the
            ' base default in place. A column name absent from the sheet makes IsNull throw
            ' ArgumentException.
            ArgumentNullException.ThrowIfNull(dRow, "dRow")

            ' The herd number is split by position: characters 0–1 and 2–9, so "1234567890" gives
            ' "12" and "34567890". A value shorter than ten characters makes Substring throw.
            If dRow.IsNull("Cheptel") = False Then SetNumeroCheptel(New IdentifiantCheptel(dRow("Cheptel").ToString.Substring(0, 2), dRow("Cheptel").ToString.Substring(2, 8)))
            ' Amounts go through CDec and counts through CInt, so a non-numeric cell throws
            ' InvalidCastException and stops the fill.
            If dRow.IsNull("Cotisation_bovine (€)") = False Then SetCotisationBovine(CDec(dRow("Cotisation_bovine (€)")))
            If dRow.IsNull("Cotisation_ovine (€)") = False Then SetCotisationOvine(CDec(dRow("Cotisation_ovine (€)")))
            If dRow.IsNull("Cotisation_caprine (€)") = False Then SetCotisationCaprine(CDec(dRow("Cotisation_caprine (€)")))
            If dRow.IsNull("Nb Jr _Vache") = False Then SetNombreJoursVache(CInt(dRow("Nb Jr _Vache")))
            If dRow.IsNull("Nb Jr _Mâle") = False Then SetNombreJoursMale(CInt(dRow("Nb Jr _Mâle")))
            If dRow.IsNull("Nb Jr _Génisse") = False Then SetNombreJoursGenisse(CInt(dRow("Nb Jr _Génisse")))
            If dRow.IsNull("UBE bovin _vache") = False Then SetUbeVache(CDec(dRow("UBE bovin _vache")))
            If dRow.IsNull("UBE bovin_autre") = False Then SetUbeAutresBovins(CDec(dRow("UBE bovin_autre")))
            ' These short column names are the sheet's own headers and are used as they stand.
            If dRow.IsNull("REOLAN") = False Then SetNombreOvinsLait(CInt(dRow("REOLAN")))
            If dRow.IsNull("REOVAN") = False Then SetNombreOvinsViande(CInt(dRow("REOVAN")))
            If dRow.IsNull("EFOEAP") = False Then SetNombreOvinsEngraissement(CInt(dRow("EFOEAP")))
            If dRow.IsNull("UBE Ovin _reproducteur") = False Then SetUbeOvinsReproducteurs(CDec(dRow("UBE Ovin _reproducteur")))
            If dRow.IsNull("UBE Ovin_engraisseur") = False Then SetUbeOvinsEngraissement(CDec(dRow("UBE Ovin_engraisseur")))
            If dRow.IsNull("RECAAN") = False Then SetNombreCaprinsLait(CInt(dRow("RECAAN")))
            If dRow.IsNull("RECVAN") = False Then SetNombreCaprinsViande(CInt(dRow("RECVAN")))
            If dRow.IsNull("EFCEAP") = False Then SetNombreCaprinsEngraissement(CInt(dRow("EFCEAP")))
            If dRow.IsNull("UBE Caprin _reproducteur") = False Then SetUbeCaprinsReproducteurs(CDec(dRow("UBE Caprin _reproducteur")))
            If dRow.IsNull("UBE caprin_engraisseur") = False Then SetUbeCaprinsEngraissement(CDec(dRow("UBE caprin_engraisseur")))
            ' The year never comes from the row: every imported entity gets the Annee built from
            ' 1950 until a caller assigns another through the Annee property.
            SetAnnee(New GallaTor.Objets.References.Annee(1950))
        End Sub

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' A placeholder is shown when no year is set, so the text never fails on a missing
                ' Annee.
                Dim an = "????"
                If Annee IsNot Nothing Then an = Annee.Notation4Chiffres
                ' Gives text such as "<herd number> (1950)" for a freshly imported entity.
                Return "{0} ({1})".ToFormatInvariant(NumeroCheptel.ToString, an)
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Effectif calcul�"
            End Get
        End Property

        ''' <summary>
        ''' Overloads the base property to add a public setter that routes through SetAnnee, so the
        ''' year fixed during the fill can be replaced.
        ''' </summary>
        Public Overloads Property Annee As GallaTor.Objets.References.Annee
            Get
                Return MyBase.Annee
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                SetAnnee(value)
            End Set
        End Property


        ''' <summary>
        ''' Deletes by year and department only and uses no state of this instance.
        ''' </summary>
        Public Function DeleteCalculUbe(an As GallaTor.Objets.References.Annee, dept As GallaTor.Objets.References.Departement) As Boolean

            'argument obligatoire
            ArgumentNullException.ThrowIfNull(an, "an")
            ' Both arguments are required; the year is checked by ThrowIfNull and the department
            ' by comparison with Nothing.
            If dept = Nothing Then Throw New ArgumentNullException("dept")

            ' déclaration des paramètres
            Dim prmCdAnnee As New SqlParameter("@CdAnnee", SqlDbType.Char, 2)
            ' Both parameters are fixed-length Char(2): the year goes in its two-digit notation,
            ' the department as given.
            Dim prmCdDept As New SqlParameter("@Departement", SqlDbType.Char, 2)

            ' valorisation des paramètres
            prmCdAnnee.Value = FillParameter(an.Notation2Chiffres)
            ' The caller receives only the Success flag of the non-query result, not a row count.
            prmCdDept.Value = FillParameter(dept)

            'exécution du stockproc
            Return ExecuteNonQuery(System.Data.CommandType.StoredProcedure, "stats.sp_Delete_CALCUL_UBE", prmCdAnnee, prmCdDept).Success
        End Function

        ''' <summary>
        ''' Each access calls NewEdeDataWorker.NewInstance.
        ''' </summary>
        Public Shared ReadOnly Property UbeStorage As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Collection filled from one Excel sheet.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ImportCalculUbeCollection

        Inherits NewBaseEdeUpdatableDataEntityCollection(Of ImportCalculUbe)

        ''' <summary>
        ''' Private, so instances come only from the NewInstance factories or from deserialization.
        ''' </summary>
        Private Sub New()
        End Sub
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' l'audace de cette ligne de code sera-t-elle un jour utilisée ?
        ''' </summary>
        <System.Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

            MyBase.GetObjectData(info, context)

        End Sub

        Public Shared Function NewInstance() As ImportCalculUbeCollection
            Return New ImportCalculUbeCollection
        End Function

        ''' <summary>
        ''' Wraps existing entities, for example the result of a query over another collection, in a
        ''' new collection.
        ''' </summary>
        Public Shared Function NewInstance(queryResult As IEnumerable(Of ImportCalculUbe)) As ImportCalculUbeCollection
            Dim retour = NewInstance()
            retour.InitializeCollection(queryResult)
            Return retour
        End Function

        ''' <summary>
        ''' Both Load overloads check their arguments and then share LoadExcel. This one passes no
        ''' progress handler.
        ''' </summary>
        Public Shared Function Load(sExcelFileName As String, sNomFeuille As String) As ImportCalculUbeCollection
            ArgumentNullException.ThrowIfNull(sExcelFileName, "sExcelFileName")
            ArgumentNullException.ThrowIfNull(sNomFeuille, "sNomFeuille")
            Return LoadExcel(sExcelFileName, sNomFeuille, Nothing)
        End Function

        Public Shared Function Load(sExcelFileName As String, sNomFeuille As String, handler As EventHandler(Of DataProcessingEventArgs)) As ImportCalculUbeCollection
            ArgumentNullException.ThrowIfNull(sExcelFileName, "sExcelFileName")
            ArgumentNullException.ThrowIfNull(sNomFeuille, "sNomFeuille")
            Return LoadExcel(sExcelFileName, sNomFeuille, handler)
        End Function

        Private Shared Function LoadExcel(sExcelFileName As String, sNomFeuille As String, handler As EventHandler(Of DataProcessingEventArgs)) As ImportCalculUbeCollection
            ' Any answer other than No selects the ACE driver.
            Dim reponse = UserMessage.MessageQuestion(MessageQuestionType.YesNo, "Pilote à utiliser", "Pour la connexion au fichier Excel, voulez-vous utiliser le pilote Microsoft.ACE.OLEDB.12.0 ?\n\nOUI : Pilote Microsoft.ACE.OLEDB.12.0\n\nNON : Microsoft.Jet.OLEDB.4.0")
            Dim chaineConnexion As String
            ' Jet 4.0 reads the file as Excel 8.0. HDR=Yes takes the first row as column names,
            ' which FillEntityFromDataRow relies on. IMEX=1 reads mixed-type columns as text.
            If reponse = UserMessageResponse.No Then
                chaineConnexion = OleDBWorker.BuildConnectionString("Microsoft.Jet.OLEDB.4.0", sExcelFileName, ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=1""")
            Else
                chaineConnexion = OleDBWorker.BuildConnectionString("Microsoft.ACE.OLEDB.12.0", sExcelFileName, ";Extended Properties=""Excel 12.0 Xml;HDR=YES"";")
            End If

            ' A new worker is created for each load and gets its connection string from the user's
            ' choice.
            Dim cmd = MiscOleDBDataWorker.NewInstance
            cmd.ChaineConnexion = chaineConnexion

            Dim retour = NewInstance()
            ' Events are connected before the query so that the handler receives progress from the
            ' read.
            ConnectDataProcessingEvents(retour, cmd, handler)

            ' Removing "]" keeps the sheet name inside its brackets: "Feuil1" gives "SELECT * FROM
            ' [Feuil1$];".
            Dim dt = cmd.GetDataTable(handler, System.Data.CommandType.Text, "SELECT * FROM [" & sNomFeuille.Replace("]", "") & "$];")

            ' A missing table makes Load return Nothing rather than an empty collection.
            If dt Is Nothing Then
                retour = Nothing
            Else
                ' The whole DataTable is handed to the base Fill.
                retour.Fill(True, False, dt)
            End If

            ' Disconnects the handlers that were connected before the read.
            DisconnectDataProcessingEvents(retour, cmd, handler)
            Return retour
        End Function
    End Class

End Namespace
