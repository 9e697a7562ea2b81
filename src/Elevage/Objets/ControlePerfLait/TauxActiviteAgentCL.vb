Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.ControlePerfLait

  ''' <summary>
  ''' Taux d'activité d'un agent CL (secteur) dans un bureau, sur une période de validité.
  ''' </summary>
  Public NotInheritable Class TauxActiviteAgentCL
    Inherits DataEntity

    Private _CdBureau As String
    Private _Secteur As String
    Private _TauxActivite As Double

    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
      _CdBureau = dRow("CdBureau").ToString
      _Secteur = dRow("Secteur").ToString
      _TauxActivite = CDbl(dRow("TauxActivite"))
    End Sub

    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
      Get
        ThrowNoReloadSupportException()
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        Return _CdBureau & "-" & _Secteur
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Taux d'activité agent CL"
      End Get
    End Property

    ''' <summary>
    ''' Part du temps de travail de référence que l'agent consacre au contrôle (1 = temps plein).
    ''' </summary>
    Public ReadOnly Property TauxActivite As Double
      Get
        Return _TauxActivite
      End Get
    End Property

    Private Shared Function ReadData(ByVal code As String, ByVal numeroSecteur As String, ByVal dtRech As DateOnly) As DataRow
      Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_CL_TAUX_ACTIVITE_AGENT_DtRech",
                                                       New SqlParameter("@CdBureau", code),
                                                       New SqlParameter("@Secteur", numeroSecteur),
                                                       New SqlParameter("@DtRech", dtRech))
    End Function

    ''' <summary>
    ''' Taux de l'agent du secteur dans le bureau code, valable à la date dtRech ; Nothing s'il n'y en a pas.
    ''' </summary>
    Public Shared Function LoadDateRech(ByVal code As String, ByVal sect As Secteur, ByVal dtRech As DateOnly) As TauxActiviteAgentCL
      ArgumentNullException.ThrowIfNull(sect, NameOf(sect))
      Dim dRow As DataRow = ReadData(code, sect.NumeroSecteur, dtRech)
      If dRow Is Nothing Then Return Nothing
      Return New TauxActiviteAgentCL(dRow, 1)
    End Function

  End Class

End Namespace
