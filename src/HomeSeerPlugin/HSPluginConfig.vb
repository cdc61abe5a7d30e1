' Provides the settings window in which the user edits the host, port and group limit. Init
' creates the settings helper and loads the skin, and OnPageLoad reads the stored values and sets
' the button labels. Each edit button opens the keyboard and changes its value in memory only; the
' save button writes all three values and returns to the previous window.
Option Compare Text
Option Explicit On
Option Strict On

Imports MediaPortal.GUI.Library

Namespace HomeSeerPlugin
Public Class HSPluginConfig : Inherits GUIWindow
#Region "Window"
    <SkinControlAttribute(11)> protected buttonSave         As GUIButtonControl =   Nothing
    <SkinControlAttribute(21)> protected buttonHost         As GUIButtonControl =   Nothing
    <SkinControlAttribute(22)> protected buttonPort         As GUIButtonControl =   Nothing
    <SkinControlAttribute(23)> protected buttonLimit        As GUIButtonControl =   Nothing
#End Region
#Region "Variables"
    ''' <summary>
    ''' This instance is separate from the main window's, so saved values reach the main window only
    ''' through the settings file, which it reads again in its OnPageLoad.
    ''' </summary>
    Dim myCommon            As HSPluginCommon =     Nothing
#End Region
#Region "Functions"
    Public Function Author() As String
        Return "Jordan Sample"
    End Function
    Public Function Description() As String
        Return "MediaPortal interface to HomeSeer configuration"
    End Function
    Public Function CanEnable() As Boolean
        Return False
    End Function
    Public Function DefaultEnabled() As Boolean
        Return False
    End Function
    Public Function GetHome(ByRef strButtonText As String, ByRef strButtonImage As String, ByRef strButtonImageFocus As String, ByRef strPictureImage As String) As Boolean
        strButtonText = String.Empty
        strButtonImage = String.Empty
        strButtonImageFocus = String.Empty
        strButtonImage = String.Empty
        strPictureImage = String.Empty
        Return False
    End Function
    ''' <summary>
    ''' The setter ignores its value, so the ID is always ConfigForm.
    ''' </summary>
    Public Overrides Property GetID() As Integer
        Get
            Return Me.GetWindowId()
        End Get
        Set(ByVal Val As Integer)
        End Set
    End Property
    Public Function GetWindowId() As Integer
        Return HSPluginCommon.ConfigForm
    End Function
    Public Function HasSetup() As Boolean
        Return True
    End Function
    Public Function PluginName() As String
        Return "HomeSeerConfig"
    End Function
    Public Sub ShowPlugin()
    End Sub
    Public Overrides Function Init() As Boolean
        ' The helper takes this window's ID, which EnterRequest passes to the keyboard's DoModal.
        Me.myCommon =   New HSPluginCommon(Me.GetID)
        Return Me.Load(GUIGraphicsContext.Skin + HSPluginCommon.ConfigSkin)
    End Function
    Protected Overrides Sub OnClicked(ByVal controlId As Integer, ByVal control As GUIControl, ByVal actionType As Action.ActionType)
        ' An exception from any edit is ignored, and the base handler still runs afterwards.
        Try
            If control Is buttonSave Then
                Me.OnButtonSave()
            End If
            If control Is buttonHost Then
                Me.myCommon.Host =  Me.myCommon.EnterRequest(Me.myCommon.Host)
            End If
            If control Is buttonPort Then
                ' The port is edited as text; CInt throws on text that is not a number, the catch
                ' below swallows it, and the port keeps its old value.
                Me.myCommon.Port =  CInt(Me.myCommon.EnterRequest("" & Me.myCommon.Port))
            End If
            If control Is buttonLimit Then
                Me.myCommon.Limit = Me.myCommon.EnterRequest(Me.myCommon.Limit)
            End If
        Catch Problem As Exception
        End Try
        MyBase.OnClicked(controlId, control, actionType)
    End Sub 'OnClicked
    Protected Overrides Sub OnPageLoad()
        Me.myCommon.ConfigLoad()
        buttonHost.Label =      Me.myCommon("Host")
        buttonPort.Label =      Me.myCommon("Port")
        buttonLimit.Label =     Me.myCommon("Limit")
        MyBase.OnPageLoad()
    End Sub 'OnPageLoad
    Private Sub OnButtonSave()
        Me.myCommon.ConfigSave()
        GUIWindowManager.ShowPreviousWindow()
    End Sub 'OnButtonSave
#End Region
End Class
End Namespace
