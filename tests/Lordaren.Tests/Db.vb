Imports Microsoft.Extensions.DependencyInjection
Imports MySqlConnector

''' <summary>
''' Rows that a test needs, written straight to the MariaDB that db/setup.sh loads, and the service
''' provider that the library's callers build.
''' </summary>
Public Module Db

    Private ReadOnly _Lock As New Object

    ''' <summary>Runs SQL text with @p0, @p1 ... bound to the values.</summary>
    Public Function Exec(sql As String, ParamArray values As Object()) As Object
        SyncLock _Lock
            Using cn As New MySqlConnection(NewEdeDataWorker.ChaineConnexion & "AllowUserVariables=true;")
                cn.Open()
                Using cmd As New MySqlCommand(sql, cn)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                    Next
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End SyncLock
    End Function

    Private _Boucles As Integer

    ''' <summary>Ear tags of a herd in ede.BOUC_BOVIN, attributed on the given date (technology "" = conventional).</summary>
    Public Sub InsererBoucles(numero As String, typeBoucle As String, typeElectronique As String, nombre As Integer, attribution As Date)
        Dim premier As Integer = Threading.Interlocked.Add(_Boucles, nombre) - nombre
        Exec("INSERT INTO ede.BOUC_BOVIN (CpCheptel, NumCheptel, CpBovin, NumBovin, TypeBoucle, TypeElectronique, DtAttribution) " &
             "SELECT 'FR', @p0, 'FR', CONCAT(@p0, LPAD(@p1 + seq, 4, '0')), @p2, @p3, @p4 FROM seq_1_to_" & nombre, numero, premier, typeBoucle, typeElectronique, attribution)
    End Sub

    ''' <summary>Sets the service provider that entities resolve from, as a caller does.</summary>
    Public Sub UseServices()
        If GallaTor.Objets.Core.BaseEntity.Services IsNot Nothing Then Return
        Dim services As New ServiceCollection()
        services.AddSingleton(New Lordaren.Apps.GestIpg.GestIpgRuntimeSettings(New Lordaren.Authentication.Entities.User("test")))
        services.AddSingleton(Of Lordaren.InterServices.Objets.ITiersLoader, Lordaren.Elevage.Objets.Arsoe.TiersLoader)()
        GallaTor.Objets.Core.BaseEntity.Services = services.BuildServiceProvider()
    End Sub

End Module
