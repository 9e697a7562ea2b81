Namespace Elevage.Objets.Arsoe

    Partial Public Class IdentifiantCheptel

        ''' <summary>Number of the holder of the herd: the herd's number.</summary>
        Public ReadOnly Property NumeroDetenteur As String
            Get
                Return Me.Numero
            End Get
        End Property

    End Class

End Namespace
