Namespace Elevage.Objets.Arsoe

    ''' <summary>A postal address (the herd's own, or its mailing address).</summary>
    Public Interface IAdresse
        ReadOnly Property Destinataire1 As String
        ReadOnly Property Destinataire2 As String
        ReadOnly Property ComplementAdresse As String
        ReadOnly Property AdresseVoie As String
        ReadOnly Property DistributionSpeciale As String
        ReadOnly Property CodePostal As String
        ReadOnly Property Commune As String
        ReadOnly Property Pays As String
        ''' <summary>The address lines without the addressee, one a line.</summary>
        ReadOnly Property AdresseSeuleFormatted As String
        ''' <summary>"67000 STRASBOURG".</summary>
        ReadOnly Property CodePostalCommune As String
    End Interface

End Namespace
