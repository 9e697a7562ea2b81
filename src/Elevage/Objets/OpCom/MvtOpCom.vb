Imports System.Runtime.Serialization
Imports System.Security
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Legacy.UI.Core
Imports GallaTor.Objets.Core
Imports System.IO.Abstractions
Imports GallaTor.UI.Core

Namespace Elevage.Objets.OpCom
''' <summary>
''' One movement of one bovine between an OpCom and a client, possibly through a centre de
''' rassemblement. Its fields are set only by the constructor and by deserialization, and every
''' property is read-only.
''' </summary>
<Serializable()> _
Public NotInheritable Class MvtOpCom
    Inherits BaseEntity

#Region " Champs "

    Private _OpCom As IdentifiantCheptel
    Private _Client As IdentifiantCheptel
    Private _DenominationClient As String
    Private _DateMouvement As Date
    Private _TypeMouvement As TypeMouvementOpCom
    Private _Bovin As IdentifiantBovin
    Private _CentreRassemblement As IdentifiantCheptel

#End Region

#Region " Constructeurs "

    ''' <summary>
    ''' No argument is checked. The Formatted properties accept missing identifiers, but
    ''' IdentiteEntiteMetier needs OpCom and Client.
    ''' </summary>
    Public Sub New(opCom As IdentifiantCheptel, client As IdentifiantCheptel, denominationClient As String, _
                   dtMvt As DateTime, typeMvt As TypeMouvementOpCom, bov As IdentifiantBovin, _
                   cr As IdentifiantCheptel)
        MyBase.New()

        _OpCom = opCom
        _Client = client
        _DenominationClient = denominationClient
        _DateMouvement = dtMvt
        _TypeMouvement = typeMvt
        _Bovin = bov
        _CentreRassemblement = cr
    End Sub

    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

#End Region

#Region " SerializationInfo "

    <SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

#Region " Sérialisation "

    ''' <summary>Sérialisation de l'entité.</summary>
    ''' <param name="writer">Zone de stockage de l'entité.</param>
    ''' <param name="context">Contexte de sérialisation.</param>
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
        ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

        ' On sérialise les données de la classe depuis la plus haute dans la hiérarchie
        MyBase.InternalSerializeOwnedData(writer, context)

        ' On sérialise les données de ce niveau
        writer.WriteObject(_OpCom)
        ' The write order must match the read order in InternalDeserializeOwnedData exactly.
        ' Adding, removing or moving a field breaks data serialized earlier.
        writer.WriteObject(_Client)
        writer.WriteOptimized(_DenominationClient)
        writer.WriteOptimized(_DateMouvement)
        ' The type is stored as its Integer value, so renumbering TypeMouvementOpCom changes the
        ' meaning of stored movements.
        writer.WriteOptimized(CType(_TypeMouvement, Integer))
        writer.WriteObject(_Bovin)
        writer.WriteObject(_CentreRassemblement)
    End Sub

    ''' <summary>DéSérialisation de l'entité.</summary>
    ''' <param name="reader">Zone de stockage de l'entité.</param>
    ''' <param name="context">Contexte de sérialisation.</param>
    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
        ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

        ' On désérialise les données de la classe depuis la plus haute dans la hiérarchie
        MyBase.InternalDeserializeOwnedData(reader, context)

        ' On désérialise les données de ce niveau
        With reader
            ' The base level is read before this one, mirroring the write side.
            _OpCom = CType(.ReadObject(), IdentifiantCheptel)
            _Client = CType(.ReadObject(), IdentifiantCheptel)
            _DenominationClient = .ReadOptimizedString()
            _DateMouvement = .ReadOptimizedDateTime()
            ' The Integer is not checked. An unknown value becomes an undefined enum value, and
            ' LibelleTypeMouvement then shows it as empty.
            _TypeMouvement = CType(.ReadOptimizedInt32(), TypeMouvementOpCom)
            _Bovin = CType(.ReadObject(), IdentifiantBovin)
            _CentreRassemblement = CType(.ReadObject(), IdentifiantCheptel)
        End With
    End Sub

#End Region

#Region " Propriétés en Lecture "

    ''' <summary>Identifiant Cheptel de l'OpCom.</summary>
    Public ReadOnly Property OpCom() As IdentifiantCheptel
        Get
            Return _OpCom
        End Get
    End Property

    ''' <summary>Numéro de SIRET de l'OpCom.</summary>
    Public ReadOnly Property OpComFormatted() As String
        Get
            ' A missing OpCom gives an empty string instead of throwing, so display code can read
            ' this directly.
            If _OpCom Is Nothing Then
                Return String.Empty
            Else
                Return _OpCom.IdentifiantTiersFormatted
            End If
        End Get
    End Property

    ''' <summary>Identifiant Cheptel du client.</summary>
    Public ReadOnly Property Client() As IdentifiantCheptel
        Get
            Return _Client
        End Get
    End Property

    ''' <summary>Numéro de SIRET du client.</summary>
    Public ReadOnly Property ClientFormatted() As String
        Get
            If _Client Is Nothing Then
                Return String.Empty
            Else
                Return _Client.IdentifiantTiersFormatted
            End If
        End Get
    End Property

    ''' <summary>Dénomination ou nom usuel du client.</summary>
    Public ReadOnly Property DenominationClient() As String
        Get
            Return _DenominationClient
        End Get
    End Property

    ''' <summary>Date du mouvement.</summary>
    Public ReadOnly Property DateMouvement() As Date
        Get
            Return _DateMouvement
        End Get
    End Property

    ''' <summary>Type de mouvement.</summary>
    Public ReadOnly Property TypeMouvement() As TypeMouvementOpCom
        Get
            Return _TypeMouvement
        End Get
    End Property

    ''' <summary>Type de mouvement de l'OpCom.</summary>
    Public ReadOnly Property LibelleTypeMouvement() As String
        Get
            ' Any value other than Entree or Sortie gives an empty label.
            If _TypeMouvement = TypeMouvementOpCom.Entree Then
                Return "Entrée"
            ElseIf _TypeMouvement = TypeMouvementOpCom.Sortie Then
                Return "Sortie"
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>Identifiant complet du bovin.</summary>
    Public ReadOnly Property Bovin() As IdentifiantBovin
        Get
            Return _Bovin
        End Get
    End Property

    ''' <summary>Numéro d'identifiant bovin.</summary>
    Public ReadOnly Property BovinFormatted() As String
        Get
            ' A missing bovine gives an empty string instead of throwing.
            If _Bovin Is Nothing Then
                Return String.Empty
            Else
                Return _Bovin.IdentifiantBovinFormatted
            End If
        End Get
    End Property

    ''' <summary>Identifiant Cheptel du centre de rassemblement.</summary>
    Public ReadOnly Property CentreRassemblement() As IdentifiantCheptel
        Get
            Return _CentreRassemblement
        End Get
    End Property

    ''' <summary>Numéro de SIRET du centre de rassemblement.</summary>
    Public ReadOnly Property CentreRassemblementFormatted() As String
        Get
            If _CentreRassemblement Is Nothing Then
                Return String.Empty
            Else
                Return _CentreRassemblement.IdentifiantTiersFormatted
            End If
        End Get
    End Property

#End Region

#Region " Propriétés Réplication "

    ''' <summary>Type de l'entité métier.</summary>
    Public Overrides ReadOnly Property TypeEntiteMetier() As String
        Get
            ' Pas optimal, mais testé avec la réplication
            Return "Mouvement OpCom"
        End Get
    End Property

    ''' <summary>Identité métier composée.</summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
        Get
            ' This needs OpCom and Client to be set, since it reads them directly. A missing centre
            ' gives an empty part. The date is written in the invariant culture.
            Return "{0}-{1}-{2:d}-{3}-{4}-{5}".ToFormatInvariant(_OpCom.IdentifiantTiersFormatted, _Client.IdentifiantTiersFormatted, _DateMouvement, _TypeMouvement, CentreRassemblementFormatted, BovinFormatted)
        End Get
    End Property

#End Region

End Class
End Namespace
