Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports System.Runtime.Serialization

Namespace Elevage.Editions

    ''' <summary>
    ''' Suivi spécifique d'une édition Elevage
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoSuiviElevage
        Inherits GallaTor.Objets.Editions.SqlServer.SqlServerBaseEditHistoSuivi

#Region " Constructeurs "

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="EditHistoSuiviElevage"/>
        ''' </summary>
        Public Sub New()
            ' Appel du constructeur de la superclasse
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref=" EditHistoSuiviElevage "/> à partir d'une ligne de données
        ''' </summary>
        ''' <param name="dRow">La ligne de données contenant les informations de l'historique de suivi Elevage</param>
        ''' <param name="rowPosition">La position de l'enregistrement dans le <see cref="DataTable"/>,
        ''' --> à utiliser si la source de données a été chargée par une requête exécutée en "paging"</param>
        ''' <remarks>Ne devrait être utilisé qu'un "Factory" de <see cref="EditHistoSuiviElevageCollection"/> pour garantir la cohérence des données</remarks>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            ' Appel du constructeur de la superclasse
            MyBase.New(dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref=" EditHistoSuiviElevage "/> à partir d'une autre instance de l'objet <see cref="SerializationInfo"/>
        ''' </summary>
        ''' <param name="info">L'objet <see cref="SerializationInfo"/> contenant les informations de l'historique de suivi Elevage</param>
        ''' <param name="context">Le contexte de sérialisation</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' Appel du constructeur de la superclasse
            MyBase.New(info, context)
        End Sub

#End Region ' Constructeurs

#Region " Propriétés "

        ''' <summary>
        ''' Obtient la "source" de rechargement des informations
        ''' </summary>
        ''' <value>Une ligne de données</value>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' The entity is reloaded by its key pair (CodeEditHisto, Rang). If either key
                ' changes, this reads a different rank's row.
                Return ReadData(CodeEditHisto, Rang)
            End Get
        End Property

        ''' <summary>
        ''' Obtient l'objet <see cref="DBWorker"/> chargé de la persistance physique des données pour la sauvegarde de l'entité
        ''' </summary>
        ''' <value>Une implémentation de l'objet <see cref="DBWorker"/></value>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                ' A new worker is returned on each access, so no connection state is shared
                ' between saves.
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region ' Propriétés

#Region " Méthodes "

        ''' <summary>
        ''' Exécute les requêtes préparatoires à la persistance physique des données de l'entité
        ''' </summary>
        ''' <param name="mode">Le mode à appliquer pour la sauvegarde ("I" : en cours de création, "U" : en cours de modification, "N" : en cours de suppression)</param>
        ''' <returns>Un booléen à <c>True</c> si les requêtes ont été exécutées correctement ; un booléen à <c>False</c> en cas d'erreur ou d'échec</returns>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' Préparation des paramètres
            Dim mParamSQLMode As New SqlParameter With {.ParameterName = "@MODE", .SqlDbType = SqlDbType.Char, .Size = 1, .Direction = ParameterDirection.Input}
            ' These parameter types must match the procedure signature. @Rang is TinyInt, so ranks
            ' are limited to 0–255, the same range as the Byte property.
            Dim mParamSQLCdEditHisto As New SqlParameter With {.ParameterName = "@CdEditHisto", .SqlDbType = SqlDbType.Int, .Direction = ParameterDirection.Input}
            Dim mParamSQLRang As New SqlParameter With {.ParameterName = "@Rang", .SqlDbType = SqlDbType.TinyInt, .Direction = ParameterDirection.Input}
            Dim mParamSQLDtHeEdition As New SqlParameter With {.ParameterName = "@DtHeEdition", .SqlDbType = SqlDbType.DateTime, .Direction = ParameterDirection.Input}
            Dim mParamSQLSuiviReponse As New SqlParameter With {.ParameterName = "@SuiviReponse", .SqlDbType = SqlDbType.Bit, .Direction = ParameterDirection.Input}
            Dim mParamSQLCdReponse As New SqlParameter With {.ParameterName = "@CdReponse", .SqlDbType = SqlDbType.Char, .Size = 2, .Direction = ParameterDirection.Input}
            Dim mParamSQLDtReponse As New SqlParameter With {.ParameterName = "@DtReponse", .SqlDbType = SqlDbType.DateTime, .Direction = ParameterDirection.Input}

            ' The mode is a single character: "I" to create, "U" to update, "N" to delete.
            mParamSQLMode.Value = FillParameter(mode)
            mParamSQLCdEditHisto.Value = FillParameter(CodeEditHisto)
            ' Rang is a Byte and can never be null, so it is sent as-is without FillParameter.
            ' Rank 0 reaches the procedure as 0.
            mParamSQLRang.Value = Rang
            mParamSQLDtHeEdition.Value = FillParameter(DateHeureEdition)
            mParamSQLSuiviReponse.Value = FillParameter(SuiviReponse)
            mParamSQLCdReponse.Value = FillParameter(CodeReponse)
            mParamSQLDtReponse.Value = FillParameter(DateReponse)

            ' With a stored procedure, SqlClient binds parameters by name. @DtReponse can
            ' therefore come before @CdReponse in the array without swapping the values.
            Dim sqlResult As QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_EDI_HISTO_SUIVI",
                                                           {mParamSQLMode, mParamSQLCdEditHisto, mParamSQLRang, mParamSQLDtHeEdition, mParamSQLSuiviReponse, mParamSQLDtReponse, mParamSQLCdReponse})

            ' The outcome of the procedure decides the returned Boolean and the entity's state
            ' after the save.
            Return ProcessEntityWithUpdateResults(sqlResult)
        End Function

        ''' <summary>
        ''' Remplit l'entité avec les données d'une ligne de données
        ''' </summary>
        ''' <param name="dRow">La ligne de données contenant les informations de l'historique de suivi Elevage</param>
        ''' <param name="rowPosition">La position de l'enregistrement dans le <see cref="DataTable"/>, --> à utiliser si la source de données a été chargée par une requête exécutée en "paging"</param>
        ''' <remarks>Ne devrait être utilisé que par un "Factory" de <see cref="EditHistoSuiviElevageCollection"/> pour garantir la cohérence des données</remarks>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ' Vérification des arguments
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

            ' Valorisation des données de l'entité
            If Not dRow.IsNull("CdEditHisto") Then CodeEditHisto = CType(dRow("CdEditHisto"), Integer)
            ' CByte throws OverflowException for values outside 0–255. A TinyInt column always
            ' stays in range.
            If Not dRow.IsNull("Rang") Then Rang = CByte(dRow("Rang"))
            If Not dRow.IsNull("DtHeEdition") Then DateHeureEdition = CDate(dRow("DtHeEdition"))
            If Not dRow.IsNull("SuiviReponse") Then SuiviReponse = CType(dRow("SuiviReponse"), Boolean)
            ' For a null column the property is left unchanged. A null CodeReponse or DateReponse
            ' keeps whatever the entity already held.
            If Not dRow.IsNull("CdReponse") Then CodeReponse = dRow("CdReponse").ToString
            If Not dRow.IsNull("DtReponse") Then DateReponse = CDate(dRow("DtReponse"))
        End Sub

        ''' <summary>
        ''' Asks the database for the highest rank recorded for this CodeEditHisto. If no value
        ''' comes back, 0 is returned, which cannot be told apart from a highest rank of 0.
        ''' </summary>
        Protected Overrides Function LoadRangMaximum() As Byte
            Dim maxRang As Object = NewEdeDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "ede.sp_getmax_EDI_HISTO_SUIVI",
                {
                    New SqlParameter("@CdEditHisto", CodeEditHisto)
                })

            If maxRang IsNot Nothing Then
                Return CByte(maxRang)
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Reads a single follow-up row, keyed by both the document code and the rank.
        ''' </summary>
        Private Shared Function ReadData(cdEditHisto As Integer, rang As Byte) As DataRow
            Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_EDI_HISTO_SUIVI",
                {
                    New SqlParameter("@CdEditHisto", cdEditHisto),
                    New SqlParameter("@Rang", rang)
                })
        End Function

        ''' <summary>
        ''' Returns Nothing when no row matches. The row position is 1 because the query yields at
        ''' most the one requested row.
        ''' </summary>
        Public Overloads Shared Function Load(cdEditHisto As Integer, rang As Byte) As EditHistoSuiviElevage
            Dim drEditHistoSuivi As DataRow = ReadData(cdEditHisto, rang)
            If drEditHistoSuivi IsNot Nothing Then
                Return New EditHistoSuiviElevage(drEditHistoSuivi, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region ' Méthodes

    End Class

End Namespace
