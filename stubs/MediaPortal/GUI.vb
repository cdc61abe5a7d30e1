' A stand-in for MediaPortal, the host program that loads the plug-in and can't be had here: its
' windows, controls, skin files and window manager, with the host's input (OK on a control or a
' list item, the context-menu key, back) and a print of the active window for the example and tests.
Imports System.IO
Imports System.Reflection

Namespace GUI.Library
    Public Class Action
        Public Enum ActionType
            ACTION_SELECT_ITEM
        End Enum
    End Class

    <AttributeUsage(AttributeTargets.Field)>
    Public Class SkinControlAttribute : Inherits Attribute
        Public ReadOnly ID As Integer
        Public Sub New(id As Integer)
            Me.ID = id
        End Sub
    End Class

    Public Interface ISetupForm
        Function Author() As String
        Function CanEnable() As Boolean
        Function DefaultEnabled() As Boolean
        Function Description() As String
        Function GetHome(ByRef strButtonText As String, ByRef strButtonImage As String, ByRef strButtonImageFocus As String, ByRef strPictureImage As String) As Boolean
        Function GetWindowId() As Integer
        Function HasSetup() As Boolean
        Function PluginName() As String
        Sub ShowPlugin()
    End Interface

    Public NotInheritable Class GUIGraphicsContext
        ''' <summary>The Skin folder beside the running program.</summary>
        Public Shared ReadOnly Property Skin As String = Path.Combine(AppContext.BaseDirectory, "Skin")
    End Class

    Public Class GUIControl
        Public ID As Integer
        Public Property Label As String = ""
        Public Property Visible As Boolean = True
        Public Sub DoUpdate()
        End Sub
        ''' <summary>The lines that show this control when its window is printed.</summary>
        Public Overridable Function Render() As String
            Return ID & " " & Label & vbLf
        End Function
    End Class

    Public Class GUIButtonControl : Inherits GUIControl
    End Class

    Public Class GUITextControl : Inherits GUIControl
    End Class

    Public Class GUIListItem
        Public Property Label As String
        Public Sub New(label As String)
            Me.Label = label
        End Sub
    End Class

    ''' <summary>
    ''' The plug-in's listener thread adds and clears items while the host prints or selects them,
    ''' so each of these takes the lock.
    ''' </summary>
    Public Class GUIListControl : Inherits GUIControl
        ReadOnly myItems As New List(Of GUIListItem)
        Public Property ItemsPerPage As Integer
        Public Property SelectedListItem As GUIListItem
        Public Sub Add(item As GUIListItem)
            SyncLock myItems
                myItems.Add(item)
            End SyncLock
        End Sub
        Public Sub Clear()
            SyncLock myItems
                myItems.Clear()
            End SyncLock
        End Sub
        ''' <summary>Selects item number, counted from 1; False where there is none.</summary>
        Friend Function SelectItem(number As Integer) As Boolean
            SyncLock myItems
                If number < 1 OrElse number > myItems.Count Then Return False
                SelectedListItem = myItems(number - 1)
                Return True
            End SyncLock
        End Function
        Public Overrides Function Render() As String
            SyncLock myItems
                Dim Text = ID & vbLf
                For Number = 1 To myItems.Count
                    Text &= "  " & Number & " " & myItems(Number - 1).Label & vbLf
                Next
                Return Text
            End SyncLock
        End Function
    End Class

    Public Class GUIWindow
        Friend ReadOnly Controls As New List(Of GUIControl)
        Public Overridable Property GetID As Integer
        Public Overridable Function Init() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Creates the controls that the skin file lists and hands each to the field marked with its
        ''' id. False where there is no such file.
        ''' </summary>
        Public Function Load(skinFile As String) As Boolean
            Dim Name = skinFile.Replace("\"c, Path.DirectorySeparatorChar)
            If Not File.Exists(Name) Then Return False
            For Each Element In XDocument.Load(Name).Descendants("control")
                Dim Control As GUIControl
                Select Case Element.Element("type").Value
                    Case "button" : Control = New GUIButtonControl()
                    Case "listcontrol" : Control = New GUIListControl()
                    Case Else : Control = New GUITextControl()
                End Select
                Control.ID = CInt(Element.Element("id").Value)
                Control.Label = If(Element.Element("label")?.Value, "")
                Controls.Add(Control)
            Next
            For Each Field In Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim Skin = Field.GetCustomAttribute(Of SkinControlAttribute)()
                If Skin IsNot Nothing Then Field.SetValue(Me, Controls.Find(Function(C) C.ID = Skin.ID))
            Next
            Return True
        End Function
        Protected Friend Overridable Sub OnClicked(controlId As Integer, control As GUIControl, actionType As Action.ActionType)
        End Sub
        Protected Friend Overridable Sub OnPageLoad()
        End Sub
        Protected Friend Overridable Sub OnPageDestroy(newWindowId As Integer)
        End Sub
        Protected Friend Overridable Sub OnShowContextMenu()
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the registered windows by id, the active one and the way back to the ones before it.
    ''' </summary>
    Public NotInheritable Class GUIWindowManager
        Shared ReadOnly myWindows As New Dictionary(Of Integer, GUIWindow) From {
            {1002, New Dialogs.VirtualKeyboard()}, {2012, New Dialogs.GUIDialogMenu()}}
        Shared ReadOnly myPrevious As New Stack(Of Integer)
        Shared myActive As GUIWindow
        Public Shared Sub Add(window As GUIWindow)
            myWindows(window.GetID) = window
        End Sub
        Public Shared Function GetWindow(id As Integer) As GUIWindow
            Dim Window As GUIWindow = Nothing
            myWindows.TryGetValue(id, Window)
            Return Window
        End Function
        Public Shared Sub ActivateWindow(id As Integer)
            If myActive IsNot Nothing Then myPrevious.Push(myActive.GetID)
            Show(id)
        End Sub
        Public Shared Sub ShowPreviousWindow()
            If myPrevious.Count > 0 Then Show(myPrevious.Pop())
        End Sub
        ''' <summary>Leaves the active window for window id; an id of no window leaves none active.</summary>
        Shared Sub Show(id As Integer)
            If myActive IsNot Nothing Then myActive.OnPageDestroy(id)
            myActive = GetWindow(id)
            If myActive IsNot Nothing Then myActive.OnPageLoad()
        End Sub
        ''' <summary>
        ''' The host's OK on a visible control of the active window. A list needs the number of the
        ''' item to select first, counted from 1.
        ''' </summary>
        Public Shared Sub Press(id As Integer, Optional item As Integer = 0)
            Dim Control = myActive?.Controls.Find(Function(C) C.ID = id AndAlso C.Visible)
            If Control Is Nothing Then Return
            Dim List = TryCast(Control, GUIListControl)
            If List IsNot Nothing AndAlso Not List.SelectItem(item) Then Return
            myActive.OnClicked(id, Control, Action.ActionType.ACTION_SELECT_ITEM)
        End Sub
        ''' <summary>The host's context-menu key.</summary>
        Public Shared Sub ShowContextMenu()
            myActive?.OnShowContextMenu()
        End Sub
        ''' <summary>The active window's id, then each visible control's id and label.</summary>
        Public Shared Function Render() As String
            If myActive Is Nothing Then Return ""
            Return "[" & myActive.GetID & "]" & vbLf &
                String.Concat(myActive.Controls.Where(Function(C) C.Visible).Select(Function(C) C.Render()))
        End Function
    End Class
End Namespace
