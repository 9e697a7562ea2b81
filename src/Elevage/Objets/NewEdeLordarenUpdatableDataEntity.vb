' Abstract base for entities built on BaseLordarenUpdatableDataEntity that all save through
' NewEdeDataWorker. Each constructor only forwards its arguments to the base. The four
' RegleAutorisationEntite values give the display, add, modify and delete rules. The DataRow
' overloads add a row and its position, and one of them also takes the
' bNoDatastateChangeToPersistant flag. UpdateDataWorker is NotOverridable, so subclasses such as
' TypeComplementCheptel cannot choose another worker. The matching collection base uses the same
' worker. DebuggerStepThrough makes the debugger step over these members.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime
Imports Lordaren.Data
Imports GallaTor.Data
Imports GallaTor.Extensions

Namespace Elevage.Objets

    <Serializable()>
    <DebuggerStepThrough()>
    Public MustInherit Class NewEdeLordarenUpdatableDataEntity
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity

#Region "Constructeurs"

        Protected Sub New()
        End Sub

        Protected Sub New(regleAffichage As Lordaren.Core.Objets.RegleAutorisationEntite, regleAjout As Lordaren.Core.Objets.RegleAutorisationEntite, regleModification As Lordaren.Core.Objets.RegleAutorisationEntite, regleSuppression As Lordaren.Core.Objets.RegleAutorisationEntite)
            MyBase.New(regleAffichage, regleAjout, regleModification, regleSuppression)
        End Sub

        Protected Sub New(regleAffichage As Lordaren.Core.Objets.RegleAutorisationEntite, regleAjout As Lordaren.Core.Objets.RegleAutorisationEntite, regleModification As Lordaren.Core.Objets.RegleAutorisationEntite, regleSuppression As Lordaren.Core.Objets.RegleAutorisationEntite, dRow As DataRow, rowPosition As Integer)
            MyBase.New(regleAffichage, regleAjout, regleModification, regleSuppression, dRow, rowPosition)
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

#Region "Méthodes d'accès à la base de données"

        Protected Overrides NotOverridable ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region ' Méthodes d'accès à la base de données

    End Class

End Namespace
