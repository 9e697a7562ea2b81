' Stand-in for the GallaTor framework (GallaTor.Objets.Editions: a printed list per entity), outside
' code that no registry serves, written from its callers.

Imports GallaTor.Objets.Core

Namespace GallaTor.Objets.Editions

    Public Class InitializingEtatEventArgs
        Inherits EventArgs

        Public Property Etat As BaseEtat
    End Class

    ''' <summary>The data of one entity written into an état.</summary>
    Public Class EtatWriteDataEventArgs(Of T As BaseEntity)
        Inherits DocumentWriteDataEventArgs(Of T, BaseEtat)

        Public Sub New(dataEntity As T, etat As BaseEtat)
            MyBase.New(dataEntity, etat)
        End Sub

        Public ReadOnly Property Etat As BaseEtat
            Get
                Return Document
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Prints one état per entity: the état comes from OnInitializingEtat, each entity writes its data
    ''' into it (OnEtatBeginWriteData, which may cancel), is printed, then reset.
    ''' </summary>
    Public MustInherit Class BaseEtatDocument(Of TEntity As BaseEntity)

        Protected Sub New(nombreExemplaires As Integer)
            Me.NombreExemplaires = nombreExemplaires
        End Sub

        Public MustOverride ReadOnly Property Description As String

        Public Property NombreExemplaires As Integer

        ''' <summary>Printer name; "" prints to the default printer.</summary>
        Public Property Imprimante As String = String.Empty

        ''' <summary>Prints the état of each entity; gives the number of états printed.</summary>
        Public Function Print(entites As IEnumerable(Of TEntity)) As Integer
            Dim ie As New InitializingEtatEventArgs()
            Me.OnInitializingEtat(ie)
            Dim nb As Integer = 0
            For Each entite As TEntity In entites
                Dim e As New EtatWriteDataEventArgs(Of TEntity)(entite, ie.Etat)
                Me.OnEtatBeginWriteData(e)
                If Not e.Cancel Then
                    ie.Etat.Imprimante = Me.Imprimante
                    ie.Etat.NombreCopies = Me.NombreExemplaires
                    ie.Etat.Print()
                    nb += 1
                End If
                Me.OnEtatResetWrittenData(e)
            Next
            Return nb
        End Function

        Protected Overridable Sub OnInitializingEtat(e As InitializingEtatEventArgs)
        End Sub

        Protected Overridable Sub OnEtatBeginWriteData(e As EtatWriteDataEventArgs(Of TEntity))
        End Sub

        Protected Overridable Sub OnEtatResetWrittenData(e As EtatWriteDataEventArgs(Of TEntity))
        End Sub

    End Class

End Namespace
