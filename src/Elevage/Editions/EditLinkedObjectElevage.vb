Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions

Namespace Elevage.Editions

    ''' <summary>
    ''' Représente l'objet auquel est lié un documet édité.
    ''' </summary>
    ''' <remarks>
    ''' <para>Un objet auquel une édition est liée est toujours identifié par un entier.
    ''' Toutefois, cet entier est lié à une table dépendant du contexte, ce qui nous
    ''' donne la possibilité de déterminer si un document est lié à un collaborateur, à
    ''' un client ou à tout autre type qui peut être défini dans les applications professionnelles.</para>
    ''' <para>Une classe dérivée est destinée à faire le lien avec l'énumération définissant ces
    ''' types d'objets supportés. Cette classe de base ne fait qu'ajouter à la classe
    ''' BaseEditLinkedObject une correspondance entre cet entier (TypeObjet) et le type
    ''' de la donnée.</para>
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class EditLinkedObjectElevage
        Inherits BaseEditLinkedObject

#Region " Constructeurs "

        ''' <summary>
        ''' Both values go to the base class. This class only adds the typed TypeObjet view.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal type As LinkedObject)

            MyBase.New(id, type)
        End Sub

        ''' <summary>
        ''' This is used when deserializing, and all state is restored by the base class.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.New(info, context)
        End Sub

#End Region

#Region " Sérialisation "

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Propriétés publiques "

#Region " Type d'objet auquel est lié Id "

        ''' <summary>
        ''' Overloads hides the base TypeObjet by signature, so code holding a BaseEditLinkedObject
        ''' reference still reaches the untyped base property. The getter casts the stored value to
        ''' LinkedObject.
        ''' </summary>
        Public Overloads Property TypeObjet() As LinkedObject
            Get
                Return CType(MyBase.TypeObjet, LinkedObject)
            End Get
            Set(ByVal value As LinkedObject)
                MyBase.TypeObjet = value
            End Set
        End Property

#End Region

#End Region

    End Class

End Namespace
