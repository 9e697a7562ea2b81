Namespace Facturation.Objets

    ''' <summary>The member of the Commande that the edition history reads (the class itself is issue 13's).</summary>
    Partial Public Class Commande

        Public Shared Function Load(id As Int32) As Commande
            Throw New NotSupportedException("Commande.Load arrives with issue 13.")
        End Function

    End Class

End Namespace
