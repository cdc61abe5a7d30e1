' Holds the connection settings and text lookup shared by the main and settings windows, each of
' which makes its own instance with its window ID. Values are read from and written to a
' MediaPortal settings file in the configuration directory: ConfigLoad must run to pick up stored
' values, and ConfigSave writes the current ones back. EnterRequest edits a value with the
' on-screen keyboard, and the default property maps a key to translated text.
Option Compare Text
Option Explicit On
Option Strict On

Imports MediaPortal.Configuration
Imports MediaPortal.GUI.Library
Imports MediaPortal.Profile
Imports MediaPortal.Dialogs

Namespace HomeSeerPlugin
Public Class HSPluginCommon
#Region "Constants"
    Public Const            ConfigForm =    6983
    Public Const            ConfigSkin =    "\HomeSeerConfig.xml"
    Public Const            MainForm =      6982
    Public Const            MainSkin =      "\HomeSeerMain.xml"
    Private Const           myConfig =      "HomeSeer.xml"
#End Region
#Region "Variables"
    Dim mySettings          As Settings =   Nothing
    Dim myID                As Integer
    Dim myHost              As String =     "127.0.0.1"
    ''' <summary>
    ''' The default port is the same number as MainForm, 6982.
    ''' </summary>
    Dim myPort              As Integer =    MainForm
    ''' <summary>
    ''' "*" allows every group; otherwise HomeSeerPlugin.Allowed expects names each enclosed in
    ''' bars, such as "|Lights|Doors|".
    ''' </summary>
    Dim myLimit             As String =     "*"
#End Region
#Region "Functions"
    Public Sub New(ByVal WID As Integer)
        Me.myID =       WID
        Me.mySettings = New Settings(Config.GetFile(Config.Dir.Config, myConfig))
    End Sub
    Public Sub ConfigLoad()
        ' Each key falls back to the value already held, so a key that is not stored keeps the
        ' default.
        Me.myHost = mySettings.GetValueAsString("HomeSeer", "Host", Me.myHost)
        Me.myPort = mySettings.GetValueAsInt("HomeSeer", "Port", Me.myPort)
        Me.myLimit = mySettings.GetValueAsString("HomeSeer", "Limit", Me.myLimit)
    End Sub
    Public Sub ConfigSave()
        Me.mySettings.SetValue("HomeSeer", "Host", Me.myHost)
        Me.mySettings.SetValue("HomeSeer", "Port", Me.myPort)
        Me.mySettings.SetValue("HomeSeer", "Limit", Me.myLimit)
    End Sub
    Public Function EnterRequest(ByVal Initial As String) As String
        ' Window 1002 is taken as the virtual keyboard. Returns "" when it is absent, and Initial
        ' unchanged when the user cancels.
        Dim Dialog =    CType(GUIWindowManager.GetWindow(1002), VirtualKeyboard)
        If Dialog Is Nothing Then Return ""
        Dialog.Reset()
        Dialog.SetLabelAsInitialText(False)
        Dialog.Text = Initial
        Dialog.DoModal(myID)
        If Not Dialog.IsConfirmed Then Return Initial
        Return Dialog.Text
    End Function
    Public Property Host() As String
        Get
            Return Me.myHost
        End Get
        Set(ByVal Val As String)
            Me.myHost = Val
        End Set
    End Property
    Public Property Limit() As String
        Get
            Return Me.myLimit
        End Get
        Set(ByVal Val As String)
            Me.myLimit = Val
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return Me.myPort
        End Get
        Set(ByVal Val As Integer)
            Me.myPort = Val
        End Set
    End Property
    Public Default ReadOnly Property Text(ByVal Val As String) As String
        Get
            Dim Txt =   Me.mySettings.GetValue("Translate", Val)
            ' An empty translation falls back to the key, so myCommon("Host") shows "Host" until a
            ' Translate entry for it is stored.
            Return CStr(IIf(Txt = "", Val, Txt))
        End Get
    End Property
#End Region
End Class
End Namespace
