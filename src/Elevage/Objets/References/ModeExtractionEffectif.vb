Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.References

    ''' <summary>A mode of extraction of herd headcounts (ref.EFF_MODE_EXTRACTION): its code and label.</summary>
    <Serializable()>
    Public Class ModeExtractionEffectif

        ''' <summary>
        ''' Both fields are ReadOnly and set only by the private constructor, so a loaded mode never
        ''' changes.
        ''' </summary>
        Private ReadOnly _IdModeExtraction As String
        Private ReadOnly _LibelleModeExtraction As String

        Private Sub New(dRow As DataRow)
            ' ToString turns a DBNull column into an empty string instead of throwing, so a null
            ' code or label gives an empty property.
            _IdModeExtraction = dRow("CdModeExtraction").ToString()
            _LibelleModeExtraction = dRow("LibModeExtraction").ToString()
        End Sub

        Public ReadOnly Property IdModeExtraction As String
            Get
                Return _IdModeExtraction
            End Get
        End Property

        Public ReadOnly Property LibelleModeExtraction As String
            Get
                Return _LibelleModeExtraction
            End Get
        End Property

        ''' <summary>The mode, or Nothing for an unknown code.</summary>
        Public Shared Function Load(code As String) As ModeExtractionEffectif
            ' The code goes to ref.sp_get_EFF_MODE_EXTRACTION as its only parameter; no row back
            ' means an unknown code, and the method returns Nothing rather than raising an error.
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ref.sp_get_EFF_MODE_EXTRACTION",
                                                                            New SqlParameter("@CdModeExtraction", code))
            Return If(dRow Is Nothing, Nothing, New ModeExtractionEffectif(dRow))
        End Function

    End Class

End Namespace
