' Provides the main window: it connects over TCP to the configured host and port, lists the VR
' entries the server announces, and sends a chosen entry back as a request. A listener thread
' reads one XML element per line, parses it with FragmentXML and updates the window under myLock,
' and the UI thread's click and page handlers take the same lock. myGroups holds "*" and each
' distinct allowed group for the group menu, while myVRGroup and myVRs are filled together so one
' index gives an entry and its group. Disconnecting from the button, on leaving the page or from
' the listener clears all three collections and the list.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Net.Sockets
Imports System.Threading
Imports System.IO

Imports MediaPortal.Configuration
Imports MediaPortal.Dialogs
Imports MediaPortal.GUI.Library
Imports MediaPortal.TagReader

Namespace HomeSeerPlugin
Public Class HomeSeerPlugin : Inherits GUIWindow : Implements ISetupForm
#Region "Window"
    <SkinControlAttribute(11)> protected buttonConnect      As GUIButtonControl =   Nothing
    <SkinControlAttribute(12)> protected buttonGroups       As GUIButtonControl =   Nothing
    <SkinControlAttribute(21)> protected listVRs            As GUIListControl =     Nothing
    <SkinControlAttribute(22)> protected textStatus         As GUITextControl =     Nothing
#End Region
#Region "Types"
#End Region
#Region "Constants"
#End Region
#Region "Variables"
    Dim myClient            As TcpClient =          Nothing
    Dim myStream            As NetworkStream =      Nothing
    Dim myWriter            As StreamWriter =       Nothing
    ''' <summary>
    ''' 1-based list of group names offered in the group menu; choosing "*" shows every entry.
    ''' </summary>
    Dim myGroups            As New Collection()
    ''' <summary>
    ''' Group of each entry, at the same index as that entry in myVRs; the two grow together only in
    ''' ThreadListener.
    ''' </summary>
    Dim myVRGroup           As New Collection()
    Dim myVRs               As New Collection()
    ''' <summary>
    ''' Set True before the listener starts and False on disconnect; the listener checks it before
    ''' each read.
    ''' </summary>
    Dim myRunning           As Boolean =            False
    Dim myCommon            As HSPluginCommon =     Nothing
    ' Held by the UI thread's handlers and by the listener while it handles a line, so only one of
    ' them uses the connection, the list and the collections at a time.
    Dim myLock              As New Object()
#End Region
#Region "Functions"
    Public Function Author() As String Implements ISetupForm.Author
        Return "Jordan Sample"
    End Function
    Public Function Description() As String Implements ISetupForm.Description
        Return "MediaPortal interface to HomeSeer"
    End Function
    Public Function CanEnable() As Boolean Implements ISetupForm.CanEnable
        Return True
    End Function
    Public Function DefaultEnabled() As Boolean Implements ISetupForm.DefaultEnabled
        Return True
    End Function
    Public Function GetHome(ByRef strButtonText As String, ByRef strButtonImage As String, ByRef strButtonImageFocus As String, ByRef strPictureImage As String) As Boolean Implements ISetupForm.GetHome
        strButtonText = Me.PluginName
        strButtonImage = String.Empty
        strButtonImageFocus = String.Empty
        strButtonImage = String.Empty
        strPictureImage = "hover_homeseer.png"
        Return True
    End Function
    Public Overrides Property GetID() As Integer
        Get
            Return Me.GetWindowId()
        End Get
        Set(ByVal Val As Integer)
        End Set
    End Property
    Public Function GetWindowId() As Integer Implements ISetupForm.GetWindowId
        Return HSPluginCommon.MainForm
    End Function
    Public Function HasSetup() As Boolean Implements ISetupForm.HasSetup
        Return True
    End Function
    Public Function PluginName() As String Implements ISetupForm.PluginName
        Return "HomeSeer"
    End Function
    Public Sub ShowPlugin() Implements ISetupForm.ShowPlugin
    End Sub
    Public Overrides Function Init() As Boolean
        Me.myClient =   Nothing
        Me.myCommon =   New HSPluginCommon(Me.GetID)
        Return Me.Load(GUIGraphicsContext.Skin + HSPluginCommon.MainSkin)
    End Function
    Protected Overrides Sub OnClicked(ByVal controlId As Integer, ByVal control As GUIControl, ByVal actionType As Action.ActionType)
        ' This runs before each handler, so any status text a handler sets stays shown.
        textStatus.Label =  ""
        SyncLock Me.myLock
            If control Is buttonConnect Then
                ' A set client is the connected state, so this button toggles between connecting
                ' and disconnecting.
                If (Me.myClient Is Nothing) Then
                    Me.OnButtonConnect()
                Else
                    Me.OnButtonDisconnect()
                End If
            ElseIf control Is buttonGroups Then
                Me.OnGroupClick()
            ElseIf control Is listVRs Then
                Me.OnVRClick(listVRs.SelectedListItem.Label)
            End If
        End SyncLock
        MyBase.OnClicked(controlId, control, actionType)
    End Sub 'OnClicked
    Protected Overrides Sub OnPageDestroy(ByVal NewWindowId As Integer)
        SyncLock Me.myLock
            Me.OnButtonDisconnect()
        End SyncLock
        MyBase.OnPageDestroy(NewWindowId)
    End Sub 'OnPageDestroy
    Protected Overrides Sub OnPageLoad()
        Me.myCommon.ConfigLoad()
        ' The label reads "-> <-" while disconnected and "-><-" while connected, each passed
        ' through the translation lookup.
        buttonConnect.Label =   Me.myCommon("-> <-")
        buttonConnect.DoUpdate()
        buttonGroups.Label =    Me.myCommon("Group")
        Me.myGroups.Add("*")
        listVRs.ItemsPerPage =  10
        listVRs.DoUpdate()
        textStatus.Label =      ""
        MyBase.OnPageLoad()
    End Sub 'OnPageLoad
    Protected Overrides Sub OnShowContextMenu()
        GUIWindowManager.ActivateWindow(HSPluginCommon.ConfigForm)
        Me.myCommon.ConfigLoad()
    End Sub 'OnShowContextMenu
    Private Sub OnButtonConnect()
        textStatus.Label =          ""
        Try
            ' The constructor connects before returning, so the UI thread waits here until the
            ' connection succeeds or fails.
            Me.myClient =   New TcpClient(Me.myCommon.Host, Me.myCommon.Port)
            Me.myStream =   Me.myClient.GetStream()
            Me.myWriter =   New StreamWriter(Me.myStream)
            ' The listener is handed its own reader of this connection's stream, made while the
            ' stream is open, so it keeps to this connection after a disconnect or a new connect.
            Dim Kicker =    New Thread(AddressOf Me.ThreadListener)
            ' Set before Start so the listener's loop condition holds on its first check.
            Me.myRunning =  True
            ' A disconnect removed "*", so a new connection adds it back.
            If (Me.FindGroup("*") = -1) Then Me.myGroups.Add("*")
            Kicker.Start(New StreamReader(Me.myStream))
            buttonConnect.Label = Me.myCommon("-><-")
            buttonGroups.Visible = True
            textStatus.Label = "OnButtonConnect"
        Catch Problem As SocketException
            Me.textStatus.Label =   "Connect failed " + Problem.ErrorCode.ToString()
            ' With no client, the button stays in the connect state for another try.
            Me.myClient =   Nothing
        Catch Problem As ArgumentOutOfRangeException
            ' A port outside 0 to 65535, which the settings window accepts.
            Me.textStatus.Label =   "Connect failed " + Problem.ParamName
        End Try
    End Sub 'OnButtonConnect
    Private Sub OnButtonDisconnect()
        ' Closing the stream ends the listener's pending ReadLine, by an exception or a null line;
        ' either way the listener then finds its stream is no longer myStream and stops.
        Me.myRunning =      False
        buttonConnect.Label =   Me.myCommon("-> <-")
        If (Me.myStream IsNot Nothing) Then Me.myStream.Close()
        Me.myStream =       Nothing
        If (Me.myClient IsNot Nothing) Then Me.myClient.Close()
        Me.myClient =       Nothing
        listVRs.Clear()
        ' This also removes "*". OnButtonConnect adds it back.
        Me.myGroups.Clear()
        Me.myVRGroup.Clear()
        Me.myVRs.Clear()
        buttonGroups.Visible = False
        textStatus.Label =  "OnButtonDisconnect"
    End Sub 'OnButtonDisconnect
    Private Function Allowed(ByRef Group As String) As Boolean
        ' Limit "*" allows every group; otherwise the group must appear between bars, so with
        ' "|Lights|Doors|" the group "Doors" matches as "|Doors|" and "Door" does not.
        ' String.Contains compares case exactly, unlike the Select Case, which follows Option
        ' Compare Text.
        Dim Limits      As String =     Me.myCommon.Limit
        Select Case Limits
            Case "*"
                Return True
        End Select
        Return Limits.Contains("|" + Group + "|")
    End Function
    ''' <summary>
    ''' Returns the 1-based position in myGroups, or -1; the match ignores case under Option Compare
    ''' Text.
    ''' </summary>
    Private Function FindGroup(ByRef Name As String) As Integer
        Dim Index       As Integer = 1
        Dim Max         As Integer = Me.myGroups.Count()
        Dim Item        As String
        While (Index <= Max)
            Item =      CStr(Me.myGroups.Item(Index))
            If (Item = Name) Then Return Index
            Index =     (Index + 1)
        End While
        Return -1
    End Function
    Private Function ListLabel(ByRef List As Collection, ByRef Index As Integer) As String
        Return CType(List.Item(Index), GUIListItem).Label
    End Function
    Private Sub OnGroupClick()
        Dim Selected =  Me.SelectGroup()
        ' "" means the menu was cancelled or could not be shown, and the list stays as it was.
        Select Case Selected
            Case ""
                Exit Sub
        End Select
        listVRs.Clear()
        Dim Index =     1
        Dim Given =     ""
        Dim Checked =   False
        Dim Max =       Me.myVRs.Count()
        ' Walks myVRGroup and myVRs together: with groups A, B, A and A selected, entries 1 and 3
        ' are shown, and "*" shows all three.
        While Index <= Max
            Checked =       False
            Given =         CStr(Me.myVRGroup.Item(Index))
            If Selected = "*" Then Checked = True
            If Given = Selected Then Checked = True
            If Checked Then listVRs.Add(CType(Me.myVRs.Item(Index), GUIListItem))
            Index =         (Index + 1)
        End While
        listVRs.DoUpdate()
    End Sub
    Private Sub OnVRClick(ByRef Selected As String)
        If (Me.myClient Is Nothing) Then Exit Sub
        ' A cancelled keyboard returns the selected label unchanged, so that label is still sent;
        ' only text that trims to empty sends nothing.
        Dim Request =   Trim(Me.myCommon.EnterRequest(Selected))
        Select Case Request
            Case ""
                Exit Sub
        End Select
        ' Escape turns quotes and markup characters into entities, so Lights "on" becomes
        ' VR="Lights &quot;on&quot;" and the line stays one well-formed element.
        Dim Send =      "<Request VR=""" + System.Security.SecurityElement.Escape(Request) + """ />"
        Me.myWriter.WriteLine(Send)
        ' StreamWriter buffers its output, so Flush sends the line now rather than when the buffer
        ' fills.
        Me.myWriter.Flush()
        textStatus.Label = Request
    End Sub
    Private Function SelectGroup() As String
        Dim Dialog =    CType(GUIWindowManager.GetWindow(2012), GUIDialogMenu)
        If Dialog Is Nothing Then Return ""
        Dialog.Reset()
        Dialog.SetHeading("Group")
        Dim Index =     1
        Dim Max =       Me.myGroups.Count()
        Dim Group =     ""
        While Index <= Max
            Group =     CStr(Me.myGroups.Item(Index))
            Dialog.Add(Group)
            Index =     (Index + 1)
        End While
        Dialog.DoModal(Me.GetWindowId)
        ' SelectedLabel is 0-based and -1 when nothing was chosen; the Collection is 1-based,
        ' hence the + 1, and the menu lists the groups in the same order.
        If (Dialog.SelectedLabel = -1) Then Return ""
        Return CStr(Me.myGroups.Item(Dialog.SelectedLabel + 1))
    End Function
    ''' <summary>
    ''' Runs on its own thread. Each line from the server is one XML element. Once the UI thread has
    ''' closed the connection that Given reads, the listener stops without touching the window.
    ''' </summary>
    Private Sub ThreadListener(ByVal Given As Object)
        Dim Reader =    CType(Given, StreamReader)
        Dim Line As String
        While Me.myRunning
            Try
                ' The read happens outside the lock, so a blocked read does not hold up the UI
                ' thread's handlers.
                Line =      Reader.ReadLine()
                SyncLock Me.myLock
                    ' The UI thread closed this connection, and may have made another, while the
                    ' line was read.
                    If (Reader.BaseStream IsNot Me.myStream) Then Exit While
                    ' A null line means the server closed its end of the connection.
                    If Line Is Nothing Then
                        textStatus.Label =  ""
                        Me.OnButtonDisconnect()
                        Exit While
                    End If
                    Dim Top =   New FragmentXML(Line)
                    Dim Item As GUIListItem
                    ' Names match in any case through UCase; an element other than Item or
                    ' Response shows its name followed by " ?".
                    Select Case UCase(Top.Name)
                        Case "ITEM"
                            Line =      Top.Find("Group")
                            ' A missing Group attribute gives "", which passes only under Limit
                            ' "*" or a limit containing "||".
                            If Me.Allowed(Line) Then
                                If (Me.FindGroup(Line) = -1) Then
                                    Me.myGroups.Add(Line)
                                End If
                                ' Added to myVRGroup and myVRs together to keep their indexes
                                ' aligned; the entry also goes into the visible list whatever
                                ' group is selected.
                                Me.myVRGroup.Add(Line)
                                Line =      Top.Find("VR")
                                Item =      New GUIListItem(Line)
                                Me.myVRs.Add(Item)
                                Me.listVRs.Add(Item)
                            End If
                        Case "RESPONSE"
                            Me.textStatus.Label =   Top.Find("Status")
                        Case Else
                            Me.textStatus.Label = Top.Name + " ?"
                    End Select
                End SyncLock
            Catch
                ' Any read error, including from the server closing the stream, clears the status
                ' and disconnects.
                SyncLock Me.myLock
                    If (Reader.BaseStream IsNot Me.myStream) Then Exit While
                    textStatus.Label =  ""
                    Me.OnButtonDisconnect()
                End SyncLock
            End Try
        End While
        Reader.Close()
    End Sub
#End Region
End Class
End Namespace
