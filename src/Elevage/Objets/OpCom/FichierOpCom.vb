' Tracks one import file on disk with its movement type, its week and a processing status, and
' exposes labels and a status icon for display. Every instance starts as NonTraite. SetStatut
' changes the status and notifies both Statut and ImageStatut. Archiver, once the file is Traite,
' renames it and resets the status. The week is either passed in or read from the names of the two
' folders above the file. Binary serialization stores the full path, both enums as integers and
' the week's ISO notation, and rebuilds the file and week from those strings.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO.Abstractions
Imports System.Runtime
Imports Lordaren.Elevage.Objets
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Namespace Elevage.Objets.OpCom

    ''' <summary>
    ''' Représente un fichier d'import produit par OpCom
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FichierOpCom
        Inherits BaseEntity

#Region "Champs privés"

        ''' <summary>
        ''' Abstracted file handle. The Friend constructor and deserialization build it on a real
        ''' FileSystem; the public constructor takes whatever IFileInfo the caller supplies.
        ''' </summary>
        Private _Fichier As IFileInfo
        Private _TypeMvt As TypeMouvementOpCom
        Private _Semaine As Semaine
        Private _Statut As StatutFichierOpCom

#End Region ' Champs privés

#Region "Constructeurs"

        ''' <summary>
        ''' Arguments are stored without checks. A Nothing file or week makes serialization and
        ''' IdentiteEntiteMetier throw, while FichierEllipsis and LibelleSemaine return an empty
        ''' string.
        ''' </summary>
        Public Sub New(file As IFileInfo, tMvt As TypeMouvementOpCom, sem As Semaine)
            _Fichier = file
            _TypeMvt = tMvt
            _Semaine = sem
            _Statut = StatutFichierOpCom.NonTraite
        End Sub

        ''' <summary>
        ''' For StructureAnneeSemaine, the level-1 parent folder gives the last four characters of
        ''' its name as the year and the level-0 parent gives the last two as the week. For example,
        ''' folders ending in 'NNNN' and '07' give 'NNNN-W07', which Semaine must accept. NonDefini
        ''' and unrecognized modes throw ArgumentException naming mode.
        ''' </summary>
        Friend Sub New(fileName As String, tMvt As TypeMouvementOpCom, mode As FindFilesOpComMode)
            Dim fSys As IFileSystem = New FileSystem()
            _Fichier = fSys.FileInfo.New(fileName)
            _TypeMvt = tMvt
            Select Case mode
                Case FindFilesOpComMode.NonDefini
                    Throw New ArgumentException("Le mode de recherche n'est pas défini.", NameOf(mode))
                Case FindFilesOpComMode.StructureAnneeSemaine
                    Dim dirSemaine As IDirectoryInfo = _Fichier.GetParentDirectory(0)
                    Dim dirAnnee As IDirectoryInfo = _Fichier.GetParentDirectory(1)
                    _Semaine = New Semaine("{0}-W{1}".ToFormatInvariant(dirAnnee.Name.Right(4), dirSemaine.Name.Right(2)))
                Case Else
                    Throw New ArgumentException("La valeur {0} de mode de recherche n'est pas reconnue.".ToFormatInvariant(mode), NameOf(mode))
            End Select
            _Statut = StatutFichierOpCom.NonTraite
        End Sub

#Region "Constructeur pour la sérialisation"

        Private Sub New(info As Serialization.SerializationInfo, context As Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Serialization.SerializationInfo, context As Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region ' Constructeur pour la sérialisation

#End Region ' Constructeurs

#Region "Sérialisation binaire"

        ''' <summary>
        ''' The write order must match InternalDeserializeOwnedData exactly. Both enums are stored
        ''' as Int32, so renumbering TypeMouvementOpCom or StatutFichierOpCom changes what
        ''' previously serialized data reads back as.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_Fichier.FullName)
            writer.WriteOptimized(CInt(_TypeMvt))
            writer.WriteOptimized(_Semaine.NotationISO)
            writer.WriteOptimized(CInt(_Statut))
        End Sub

        ''' <summary>
        ''' Rebuilds the file handle on a new real FileSystem and the week by passing the stored ISO
        ''' notation back to the Semaine constructor.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader)
            Dim fSys As IFileSystem = New FileSystem()
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _Fichier = fSys.FileInfo.New(.ReadOptimizedString)
                _TypeMvt = CType(.ReadOptimizedInt32, TypeMouvementOpCom)
                _Semaine = New Semaine(.ReadOptimizedString)
                _Statut = CType(.ReadOptimizedInt32, StatutFichierOpCom)
            End With
        End Sub

#End Region ' Sérialisation binaire

#Region "Propriétés métier"

        Public ReadOnly Property Fichier As IFileInfo
            Get
                Return _Fichier
            End Get
        End Property

        Public ReadOnly Property FichierEllipsis As String
            Get
                If _Fichier Is Nothing Then
                    Return String.Empty
                End If
                Return _Fichier.ToEllipsedString(2)
            End Get
        End Property

        Public ReadOnly Property TypeMouvement As TypeMouvementOpCom
            Get
                Return _TypeMvt
            End Get
        End Property

        ''' <summary>
        ''' Only Entree and Sortie have labels; any other value shows as an empty string.
        ''' </summary>
        Public ReadOnly Property LibelleTypeMouvement As String
            Get
                If _TypeMvt = TypeMouvementOpCom.Entree Then
                    Return "Entrée"
                ElseIf _TypeMvt = TypeMouvementOpCom.Sortie Then
                    Return "Sortie"
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property Semaine As Semaine
            Get
                Return _Semaine
            End Get
        End Property

        ''' <summary>
        ''' The week number is padded to two digits, so week 7 appears after the year as ' - 07'.
        ''' </summary>
        Public ReadOnly Property LibelleSemaine As String
            Get
                If _Semaine Is Nothing Then
                    Return String.Empty
                End If
                Return "{0} - {1:00}".ToFormatInvariant(_Semaine.NumeroAnnee, _Semaine.NumeroSemaine)
            End Get
        End Property

        Public ReadOnly Property Statut As StatutFichierOpCom
            Get
                Return _Statut
            End Get
        End Property

        ''' <summary>
        ''' NonTraite and unrecognized states get a blank 16x16 image. Using disposes the template,
        ''' so a new Bitmap copied from it is returned rather than the template itself.
        ''' </summary>
        Public ReadOnly Property ImageStatut As System.Drawing.Bitmap
            Get
                Using bmpVide As New System.Drawing.Bitmap(16, 16)
                    Select Case _Statut
                        Case StatutFichierOpCom.NonTraite
                            Return New System.Drawing.Bitmap(bmpVide)
                        Case StatutFichierOpCom.Traite
                            Return My.Resources.Lordaren_Elevage_Objets_OpCom.Accept
                        Case StatutFichierOpCom.EnCours
                            Return My.Resources.Lordaren_Elevage_Objets_OpCom.Hourglass
                        Case StatutFichierOpCom.EnErreur
                            Return My.Resources.Lordaren_Elevage_Objets_OpCom.Exclamation
                        Case Else
                            Return New System.Drawing.Bitmap(bmpVide)
                    End Select
                End Using
            End Get
        End Property

#Region "Identité métier"

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Fichier d'import OpCom"
            End Get
        End Property

        ''' <summary>
        ''' The full path is the identity, so two instances for the same path report the same
        ''' identity.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return Fichier.FullName
            End Get
        End Property

#End Region ' Identité métier

#End Region ' Propriétés métier

#Region "Méthodes métier"

        Public Sub ResetStatut()
            SetStatut(StatutFichierOpCom.NonTraite)
        End Sub

        ''' <summary>
        ''' ImageStatut is notified together with Statut because it is computed from the status. An
        ''' InvalidOperationException raised during the changed notification is swallowed, so the
        ''' new status is kept anyway.
        ''' </summary>
        Friend Sub SetStatut(value As StatutFichierOpCom)
            OnPropertyChanging("Statut", "ImageStatut")
            _Statut = value
            Try
                OnPropertyChanged("Statut", "ImageStatut")
            Catch ex As InvalidOperationException
            End Try
        End Sub

        ''' <summary>
        ''' Only a Traite file is archived; any other status returns False and touches nothing. The
        ''' file gets the .old extension in its own folder, so 'mvt.csv' becomes 'mvt.old'.
        ''' File.Move throws if that name already exists, and the status then stays Traite. After
        ''' the move, the status returns to NonTraite by direct assignment with no change
        ''' notification, and Fichier still holds the old path.
        ''' </summary>
        Public Function Archiver() As Boolean
            If _Statut <> StatutFichierOpCom.Traite Then Return False
            Dim strNewFileName As String = _Fichier.FullName
            strNewFileName = IO.Path.ChangeExtension(strNewFileName, ".old")
            IO.File.Move(_Fichier.FullName, strNewFileName)
            _Statut = StatutFichierOpCom.NonTraite
            Return True
        End Function

#End Region ' Méthodes métier

    End Class

End Namespace
