' Stand-in for the GallaTor framework (GallaTor.UI.Core), outside code that no registry serves.
' There is no screen here: messages go to the console, and a question gets the answer that the
' caller set beforehand (Yes unless set).

Namespace GallaTor.UI.Core

    Public Enum MessageQuestionType
        YesNo
    End Enum

    Public Enum UserMessageResponse
        Yes
        No
    End Enum

    Public Module UserMessage

        ''' <summary>Answer given to the next questions.</summary>
        Public Property QuestionAnswer As UserMessageResponse = UserMessageResponse.Yes

        ''' <summary>Every message shown, in order: "title: text".</summary>
        Public ReadOnly Property Messages As New List(Of String)

        Private Sub Show(kind As String, title As String, text As String, args As Object())
            Dim line As String = title & ": " & If(args Is Nothing OrElse args.Length = 0, text, String.Format(Globalization.CultureInfo.CurrentCulture, text, args))
            Messages.Add(line)
            Console.WriteLine("[{0}] {1}", kind, line)
        End Sub

        Public Sub MessageInformation(title As String, text As String, ParamArray args As Object())
            Show("Information", title, text, args)
        End Sub

        Public Sub MessageWarning(title As String, text As String, ParamArray args As Object())
            Show("Attention", title, text, args)
        End Sub

        Public Sub MessageCritical(title As String, text As String, ParamArray args As Object())
            Show("Erreur", title, text, args)
        End Sub

        Public Function MessageQuestion(type As MessageQuestionType, title As String, text As String, ParamArray args As Object()) As UserMessageResponse
            Show("Question", title, text, args)
            Return QuestionAnswer
        End Function

    End Module

End Namespace
