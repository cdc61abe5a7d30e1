' A stand-in for MediaPortal, the host program that loads the plug-in and can't be had here: its
' on-screen keyboard and menu dialog, which print and read the answer from standard input.
Imports MediaPortal.GUI.Library

Namespace Dialogs
    Public Class VirtualKeyboard : Inherits GUIWindow
        Public Property Text As String = ""
        Public ReadOnly Property IsConfirmed As Boolean
        Public Sub Reset()
            Text = ""
            _IsConfirmed = False
        End Sub
        Public Sub SetLabelAsInitialText(value As Boolean)
        End Sub
        ''' <summary>
        ''' Reads one line: "back" alone or the end of input cancels; any other line, an empty one
        ''' too, is the confirmed text.
        ''' </summary>
        Public Sub DoModal(parentId As Integer)
            Console.WriteLine("Keyboard: " & Text)
            Dim Line = Console.ReadLine()
            _IsConfirmed = Line IsNot Nothing AndAlso Line <> "back"
            If IsConfirmed Then Text = Line
        End Sub
    End Class

    Public Class GUIDialogMenu : Inherits GUIWindow
        ReadOnly myEntries As New List(Of String)
        Dim myHeading As String = ""
        ''' <summary>The chosen entry counted from 0, or -1.</summary>
        Public ReadOnly Property SelectedLabel As Integer = -1
        Public Sub Reset()
            myEntries.Clear()
            _SelectedLabel = -1
        End Sub
        Public Sub SetHeading(heading As String)
            myHeading = heading
        End Sub
        Public Sub Add(label As String)
            myEntries.Add(label)
        End Sub
        ''' <summary>Reads one line: a listed number chooses that entry; anything else, none.</summary>
        Public Sub DoModal(parentId As Integer)
            Console.WriteLine(myHeading)
            For Number = 1 To myEntries.Count
                Console.WriteLine("  " & Number & " " & myEntries(Number - 1))
            Next
            Dim Chosen As Integer
            If Integer.TryParse(Console.ReadLine(), Chosen) AndAlso Chosen >= 1 AndAlso Chosen <= myEntries.Count Then
                _SelectedLabel = Chosen - 1
            End If
        End Sub
    End Class
End Namespace
