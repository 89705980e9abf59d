' Stand-in for MediaPortal's library (MediaPortal.Dialogs): the virtual keyboard, typed as one line
' of standard input.
Imports MediaPortal.GUI.Library

Namespace MediaPortal.Dialogs

    Public Class VirtualKeyboard
        Inherits GUIWindow

        '
        ' >>> VARIABLES
        '
        Public Text As String = ""
        Public IsConfirmed As Boolean

        Public Sub New()
            GetID = 1002
        End Sub

        '
        ' >>> METHODS
        '
        ' --- Empty the keyboard --------------------------------------------
        Public Sub Reset()
            Text = ""
            IsConfirmed = False
        End Sub

        ' --- Show the text as a label that typing replaces; nothing is drawn here
        Public Sub SetLabelAsInitialText(ByVal Value As Boolean)
        End Sub

        ' --- Show the text and read a line: a non-empty one is confirmed, an empty one or the end
        ' of input cancels
        Public Sub DoModal(ByVal ParentId As Integer)
            Console.WriteLine("VirtualKeyboard: " & Text)
            Dim myLine As String = Console.ReadLine()
            IsConfirmed = Not String.IsNullOrEmpty(myLine)
            If IsConfirmed Then Text = myLine
        End Sub

    End Class

End Namespace
