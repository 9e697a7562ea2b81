' Abstract base for SqlServerUpdatableDataEntity subclasses. Its constructors forward to the base
' unchanged, and it fixes UpdateDataWorker to NewEdeDataWorker.NewInstance with no further
' override allowed. It also gives subclasses the current user from the application's runtime
' settings service.
Imports System.Runtime
Imports Lordaren.Data
Imports GallaTor.Data
Imports GallaTor.Objets.Core.SqlServer
Imports Microsoft.Extensions.DependencyInjection

Namespace Elevage.Objets

    <Serializable()>
    <DebuggerStepThrough()>
    Public MustInherit Class NewEdeUpdatableDataEntity
        Inherits SqlServerUpdatableDataEntity

#Region "Constructeurs"

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer, bNoDatastateChangeToPersistant As Boolean)
            MyBase.New(dRow, rowPosition, bNoDatastateChangeToPersistant)
        End Sub

#Region "Constructeur pour la sérialisation"

        Protected Sub New(info As Serialization.SerializationInfo, context As Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region ' Constructeur pour la sérialisation

#End Region ' Constructeurs

#Region "Utilisateur courant"

        ''' <summary>
        ''' Resolves GestIpgRuntimeSettings from Services on every access and returns its User.
        ''' GetRequiredService throws InvalidOperationException when that service is not registered.
        ''' </summary>
        Protected ReadOnly Property CurrentUser As Lordaren.Authentication.Entities.User
            Get
                Return Services.GetRequiredService(Of Lordaren.Apps.GestIpg.GestIpgRuntimeSettings)().User
            End Get
        End Property

#End Region ' Utilisateur courant

#Region "Méthodes d'accès à la base de données"

        Protected Overrides NotOverridable ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region ' Méthodes d'accès à la base de données

    End Class

End Namespace
