Imports Lordaren.Core.Data

Namespace Data

    ''' <summary>
    ''' Worker of the EDE database (schemas ede, ref, stats and dbo).
    ''' </summary>
    Public NotInheritable Class NewEdeDataWorker
        Inherits NewLordarenDataWorker

        ''' <summary>
        ''' Connection to the EDE database: the environment variable LORDAREN_EDE_CONNECTION, else the
        ''' local MariaDB that the README and .ci/run start.
        ''' </summary>
        Public Shared Property ChaineConnexion As String =
            If(Environment.GetEnvironmentVariable("LORDAREN_EDE_CONNECTION"),
               "Server=localhost;Port=3306;User ID=lordaren;Password=lordaren;Database=dbo;")

        Private Sub New()
            MyBase.New(ChaineConnexion)
        End Sub

        Public Shared Function NewInstance() As NewLordarenDataWorker
            Return New NewEdeDataWorker()
        End Function

    End Class

End Namespace
