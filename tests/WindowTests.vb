Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MediaPortal.GUI.Library
Imports Xunit
Imports Plugin = HomeSeerPlugin.HomeSeerPlugin

''' <summary>
''' The plug-in's windows as the host joins them, driven through the host's input, with the test as
''' the HomeSeer server. The windows share the host's state, so these tests run one after another.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own listener; port 0 lets
    ''' the system choose a free port, which Port reads back from the bound endpoint.
    ''' </summary>
    ReadOnly Server As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Server.Start()
    End Sub

    Function Port() As Integer
        Return CType(Server.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>Writes HomeSeer.xml, then creates, initialises and registers both windows and opens the main one.</summary>
    Shared Sub Open(Port As Integer, Optional Limit As String = "*", Optional Translate As XElement = Nothing)
        ' Embedding a Translate of Nothing adds no content, so the settings then hold only the
        ' HomeSeer section.
        Dim Settings = <profile><section name="HomeSeer"><entry name="Port"><%= Port %></entry><entry name="Limit"><%= Limit %></entry></section><%= Translate %></profile>
        ' Moved into place whole, as the listener threads of earlier tests may be reading it.
        Dim Target = Path.Combine(AppContext.BaseDirectory, "HomeSeer.xml")
        Settings.Save(Target & ".new")
        File.Move(Target & ".new", Target, True)
        ' Fresh windows are built for every test; Add replaces any window already kept under the
        ' same id, but the manager's active window and way back carry over from earlier tests.
        For Each Window As GUIWindow In {New Plugin.HomeSeerPlugin(), New Plugin.HSPluginConfig()}
            Window.Init()
            GUIWindowManager.Add(Window)
        Next
        GUIWindowManager.ActivateWindow(Plugin.HSPluginCommon.MainForm)
    End Sub

    ''' <summary>Opens the main window, presses Connect and sends Lines on the connection it made.</summary>
    Function Connect(Limit As String, ParamArray Lines() As String) As TcpClient
        Open(Port(), Limit)
        ' Server.Pending is checked right after the press, so the test expects the plug-in to have
        ' connected before Press returns.
        GUIWindowManager.Press(11)
        Assert.True(Server.Pending())
        Dim Client = Server.AcceptTcpClient()
        ' Bounds the ReadLine in SendingACommandSendsTheEditedTextAsOneRequest, which would
        ' otherwise block if no request arrives.
        Client.ReceiveTimeout = 5000
        Send(Client, Lines)
        Return Client
    End Function

    Shared Sub Send(Client As TcpClient, ParamArray Lines() As String)
        ' The writer is never disposed, since disposing it would close the client's stream;
        ' AutoFlush puts each line on the wire at once.
        Dim Writer As New StreamWriter(Client.GetStream()) With {.AutoFlush = True}
        For Each Line In Lines
            Writer.WriteLine(Line)
        Next
    End Sub

    Shared Function Item(Group As String, VR As String) As String
        Return (<Item Group=<%= Group %> VR=<%= VR %>/>).ToString()
    End Function

    ''' <summary>Waits up to five seconds for the active window to show Text.</summary>
    Shared Sub Shows(Text As String)
        Dim Shown = GUIWindowManager.Render()
        ' The plug-in's listener thread fills the window while the test runs, so the print is
        ' polled: 100 tries 50 ms apart make the five seconds.
        For Attempt = 1 To 100
            If Shown.Contains(Text) Then Exit For
            Thread.Sleep(50)
            Shown = GUIWindowManager.Render()
        Next
        Assert.Contains(Text, Shown)
    End Sub

    ''' <summary>The numbered entries of a printed list or menu, joined by bars.</summary>
    Shared Function Entries(Printed As String) As String
        ' List items and menu entries are printed after two spaces; for example "21\n  1 a1\n  2
        ' a2\n" gives "1 a1|2 a2".
        Return String.Join("|", Printed.Split(vbLf(0)).Where(Function(Line) Line.StartsWith("  ")).Select(Function(Line) Line.Trim()))
    End Function

    ''' <summary>Presses Group, answers the menu dialog and returns its entries.</summary>
    Shared Function Menu(Answer As String) As String
        Dim Printed As New StringWriter()
        ' The menu dialog prints to and reads from the console, so both are redirected; they stay
        ' redirected after this returns.
        Console.SetOut(Printed)
        Console.SetIn(New StringReader(Answer))
        GUIWindowManager.Press(12)
        Return Entries(Printed.ToString())
    End Function

    <Fact>
    Sub OpeningShowsCaptionsFromTranslateOrTheKey()
        Open(Port(), "*", <section name="Translate"><entry name="Group">Gruppe</entry></section>)
        ' The expected print has control 12 captioned from Translate, an empty list 21 and a
        ' status 22 with only a trailing space.
        Assert.Equal("[6982]" & vbLf & "11 -> <-" & vbLf & "12 Gruppe" & vbLf & "21" & vbLf & "22 " & vbLf, GUIWindowManager.Render())
    End Sub

    <Theory>
    <InlineData("*", "1 a1|2 c1|3 b1|4 a2", "1 *|2 A|3 C|4 B")>
    <InlineData("|A|B|", "1 a1|2 b1|3 a2", "1 *|2 A|3 B")>
    Sub ConnectListsTheAllowedCommandsAndEachGroupOnce(Limit As String, Listed As String, Groups As String)
        ' With "*" every command is listed; with "|A|B|" the C item is left out. The group menu
        ' starts with "*", then each group once, in order of first appearance.
        Connect(Limit, Item("A", "a1"), Item("C", "c1"), Item("B", "b1"), Item("A", "a2"))
        Shows("a2")
        Assert.Equal(Listed, Entries(GUIWindowManager.Render()))
        Assert.Equal(Groups, Menu("back"))
    End Sub

    <Fact>
    Sub ResponseSetsTheStatusAndOtherElementsAreQueried()
        Dim Client = Connect("*", "<Response Status=""Lights are on"" />")
        Shows("22 Lights are on" & vbLf)
        Send(Client, "<Dimmer />")
        ' An element other than Item or Response is expected to show as its name followed by " ?".
        Shows("22 Dimmer ?" & vbLf)
    End Sub

    <Fact>
    Sub GroupMenuFiltersTheListAndCancelKeepsIt()
        Dim Client = Connect("*", Item("A", "a1"), Item("B", "b1"), Item("A", "a2"))
        Shows("a2")
        ' Entry 2 is A in the menu "*", A, B; "back" is not a number, so nothing is chosen and the
        ' filter stays; entry 1, "*", lists everything again.
        Menu("2")
        Assert.Equal("1 a1|2 a2", Entries(GUIWindowManager.Render()))
        Menu("back")
        Assert.Equal("1 a1|2 a2", Entries(GUIWindowManager.Render()))
        Menu("1")
        Assert.Equal("1 a1|2 b1|3 a2", Entries(GUIWindowManager.Render()))
        ' The server closes the connection while the menu is open; the disconnect waits for the choice.
        Console.SetIn(New Answer("3", AddressOf Client.Close))
        GUIWindowManager.Press(12)
        Shows("22 OnButtonDisconnect")
    End Sub

    <Fact>
    Sub SendingACommandSendsTheEditedTextAsOneRequest()
        Dim Client = Connect("*", Item("A", "a1"))
        Shows("a1")
        ' The first line is empty and the second has spaces around it; the assertions expect the
        ' status and the single request read to hold the text without those spaces, with quote,
        ' ampersand and angle brackets escaped.
        Console.SetIn(New StringReader(vbLf & " Say ""hi"" & <go> " & vbLf))
        GUIWindowManager.Press(21, 1)
        GUIWindowManager.Press(21, 1)
        Assert.Contains("22 Say ""hi"" & <go>" & vbLf, GUIWindowManager.Render())
        Assert.Equal("<Request VR=""Say &quot;hi&quot; &amp; &lt;go&gt;"" />", New StreamReader(Client.GetStream()).ReadLine())
    End Sub

    <Fact>
    Sub DisconnectByTheServerOrTheButtonClearsListAndGroups()
        Connect("*", Item("A", "a1")).Close()
        Shows("22 OnButtonDisconnect")
        GUIWindowManager.Press(11)
        ' Only B is then offered in the menu, so the first connection's group A is expected to be
        ' gone.
        Send(Server.AcceptTcpClient(), Item("B", "b1"))
        Shows("b1")
        Assert.Equal("1 *|2 B", Menu("back"))
        GUIWindowManager.Press(11)
        ' Control 12 is missing from this expected print, so after this disconnect the group
        ' button is expected to be hidden.
        Assert.Equal("[6982]" & vbLf & "11 -> <-" & vbLf & "21" & vbLf & "22 OnButtonDisconnect" & vbLf, GUIWindowManager.Render())
    End Sub

    <Fact>
    Sub ConnectWithNothingListeningShowsConnectFailed()
        Dim Closed = Port()
        ' The listener is stopped so that nothing answers on its port; 70000 then lies beyond the
        ' largest TCP port, 65535, and is expected to fail with the same status.
        Server.Stop()
        Open(Closed)
        GUIWindowManager.Press(11)
        Assert.Contains("22 Connect failed ", GUIWindowManager.Render())
        Open(70000)
        GUIWindowManager.Press(11)
        Assert.Contains("22 Connect failed ", GUIWindowManager.Render())
    End Sub

    <Fact>
    Sub SettingsAreEditedSavedAndUsedByTheNextConnect()
        Open(1)
        GUIWindowManager.ShowContextMenu()
        Assert.Equal("[6983]" & vbLf & "11 Save" & vbLf & "21 Host" & vbLf & "22 Port" & vbLf & "23 Limit" & vbLf, GUIWindowManager.Render())
        Console.SetIn(New StringReader(String.Join(vbLf, "localhost", Port(), "abc", "|A|")))
        ' The console supplies the host, then the port, then "abc" for the second Port press, then
        ' the limit; the saved port still equals Port(), so "abc" is expected not to replace it.
        For Each Id In {21, 22, 22, 23, 11}
            GUIWindowManager.Press(Id)
        Next
        Assert.StartsWith("[6982]", GUIWindowManager.Render())
        Dim Saved = XElement.Load(Path.Combine(AppContext.BaseDirectory, "HomeSeer.xml"))
        Assert.Equal({"localhost", CStr(Port()), "|A|"}, Saved.<section>.<entry>.Select(Function(Entry) Entry.Value))
        GUIWindowManager.Press(11)
        Assert.True(Server.Pending())
        Send(Server.AcceptTcpClient(), Item("A", "a1"), Item("B", "b1"), Item("A", "a2"))
        Shows("a2")
        Assert.Equal("1 a1|2 a2", Entries(GUIWindowManager.Render()))
    End Sub
End Class

''' <summary>A menu answer that runs Before, then waits long enough for a listener that is not kept out to act on it.</summary>
Class Answer : Inherits TextReader
    ReadOnly Line As String
    ReadOnly Before As System.Action

    Sub New(Line As String, Before As System.Action)
        Me.Line = Line
        Me.Before = Before
    End Sub

    Public Overrides Function ReadLine() As String
        ' Before runs while the menu dialog is waiting for its answer, and the pause gives the
        ' listener thread time to see the closed connection.
        Before()
        Thread.Sleep(500)
        Return Line
    End Function
End Class

Public Class FragmentXMLTests
    <Fact>
    Sub ReadsTheElementNameAndAttributes()
        Dim Fragment As New HomeSeerPlugin.FragmentXML("<Item Group=""Lights"" VR=""On &amp; off"" />")
        Assert.Equal("Item", Fragment.Name())
        ' Attribute lookup is expected to ignore case, decode entities, and give "" for a missing
        ' attribute and for the name of a cut-off fragment.
        Assert.Equal("Lights", Fragment.Find("group"))
        Assert.Equal("On & off", Fragment.Find("VR"))
        Assert.Equal("", Fragment.Find("Status"))
        Assert.Equal("", New HomeSeerPlugin.FragmentXML("<Item Group=").Name())
    End Sub
End Class
