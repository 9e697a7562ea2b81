Namespace Elevage.Objets.Arsoe

    Partial Public Class Cheptel

        ''' <summary>N98 tags of the herd still available, read from the database.</summary>
        Public ReadOnly Property StockN98Disponible As BoucleNaissBovinCollection
            Get
                Return BoucleNaissBovinCollection.LoadStockDisponible(Me.NumeroCheptel)
            End Get
        End Property

        ''' <summary>The herd's current sheep/goat indicatif, or Nothing.</summary>
        Public ReadOnly Property IndicatifOvinCaprinActif As IndicatifOvinCaprin
            Get
                Dim numIndicatif As Object = NewEdeDataWorker.NewInstance().ExecuteScalar(CommandType.StoredProcedure, "ede.sp_get_CHEPTEL_INDICATIF_OC_Actif", Me.ParametresCheptel())
                Return If(numIndicatif Is Nothing OrElse IsDBNull(numIndicatif), Nothing, New IndicatifOvinCaprin(numIndicatif.ToString()))
            End Get
        End Property

        ''' <summary>Recipient, address lines, postal code and commune, one a line.</summary>
        Public ReadOnly Property AdresseCompleteFormatted As String
            Get
                Return String.Join(Environment.NewLine, {Me.Destinataire1, Me.AdresseSeuleFormatted, Me.CodePostalCommune}.Where(Function(l) l.Length > 0))
            End Get
        End Property

    End Class

End Namespace
