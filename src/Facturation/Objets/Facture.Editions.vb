Namespace Facturation.Objets

    ''' <summary>The member of the Facture that the edition history reads (the class itself is issue 13's).</summary>
    Partial Public Class Facture

        Public Shared Function Load(id As Int32) As Facture
            Throw New NotSupportedException("Facture.Load arrives with issue 13.")
        End Function

    End Class

End Namespace
