' Plays MediaPortal's part: creates the plug-in's windows, opens the main one, and passes on the
' keys read from standard input, a line at a time, printing the active window after each:
' "N" presses OK on control N, "N K" selects item K of list N and presses OK, "menu" is the
' context-menu key, "back" goes back and an empty line only prints again.
Imports MediaPortal.GUI.Library
Imports Plugin = HomeSeerPlugin.HomeSeerPlugin

Module Program
    Sub Main()
        Dim Main As New Plugin.HomeSeerPlugin()
        For Each Window As GUIWindow In {Main, New Plugin.HSPluginConfig()}
            Window.Init()
            GUIWindowManager.Add(Window)
        Next
        Dim Form As ISetupForm = Main
        Dim Text = "", Image = "", Focus = "", Picture = ""
        Form.GetHome(Text, Image, Focus, Picture)
        Console.WriteLine(Form.PluginName() & " by " & Form.Author() & ": " & Form.Description() & " [" & Text & "]")
        GUIWindowManager.ActivateWindow(Form.GetWindowId())
        Console.Write(GUIWindowManager.Render())
        Dim Line = Console.ReadLine()
        While Line IsNot Nothing
            Dim Words = Line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If Line = "menu" Then
                GUIWindowManager.ShowContextMenu()
            ElseIf Line = "back" Then
                GUIWindowManager.ShowPreviousWindow()
            ElseIf Words.Length > 0 Then
                GUIWindowManager.Press(CInt(Val(Words(0))), CInt(Val(Words.ElementAtOrDefault(1))))
            End If
            Console.Write(GUIWindowManager.Render())
            Line = Console.ReadLine()
        End While
        ' Leaving the window, for the home screen that this example does not have, disconnects.
        GUIWindowManager.ActivateWindow(0)
    End Sub
End Module
