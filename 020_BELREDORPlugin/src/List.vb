' Exposes a plugin through the Packet.IPlugin contract. Auto-properties hold its name, tooltip
' text, icon variants, host and root path. Events let handlers react to search, focus, tooltip,
' calendar and reminder requests. Visual Basic only allows RaiseEvent inside the declaring class,
' so a public RaiseEvent_ method for each event lets other code fire it, passing the arguments
' through unchanged. The constructor calls InitializeComponent and then turns on double buffering.
' Win32 interop types sit alongside: GetWindow command codes, the APPBARDATA structure and window
' hit-test codes.
Imports System.Windows.Forms
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports BELREDOR.User

Imports System.Runtime.InteropServices

Namespace BELREDOR.Plugin
Public Class List
    Implements Packet.IPlugin

    Event Initiate()
    Event SearchPlugins(ByVal str1 As String)
    Event SearchOpen()
    ''' <summary>
    ''' Being Shared, handlers attach to the class rather than to an instance, so
    ''' RaiseEvent_HideTitle called on any instance reaches every handler.
    ''' </summary>
    Public Shared Event HideTitle()
    Event FocusList()
    Event SearchKey(ByVal sender As Object, e As System.Windows.Forms.KeyEventArgs)
    Event DisableToolTip()
    Event EnableToolTip()
    Event OpenCalendarMonthView(st As Boolean)
    Event AddReminderFromChat(userr As String, msg As String, title As String, chatkey As String, MsgReminder As String)


    Public Property PluginName As String Implements Packet.IPlugin.PluginName

    Public Property ToolTipText As String Implements Packet.IPlugin.ToolTipText

    Public Property Icon As System.Drawing.Image Implements Packet.IPlugin.Icon

    Public Property DarkIcon As System.Drawing.Image Implements Packet.IPlugin.DarkIcon

    Public Property SelectedIcon As System.Drawing.Image Implements Packet.IPlugin.SelectedIcon

    Public Property AlertIcon As System.Drawing.Image Implements Packet.IPlugin.AlertIcon

    Public Property AlertDarkIcon As System.Drawing.Image Implements Packet.IPlugin.AlertDarkIcon

    Public Property SelectedAlertIcon As System.Drawing.Image Implements Packet.IPlugin.SelectedAlertIcon

    ''' <summary>
    ''' Although Protected, this and _rootPath are still reachable from outside through IPlugin.Host
    ''' and IPlugin.RootPath, because VB lets a non-public member implement an interface member.
    ''' </summary>
    Protected Property _host As Packet.IPluginHost Implements Packet.IPlugin.Host

    Protected Property _defaultView As Boolean

    Protected Property _rootPath As String Implements Packet.IPlugin.RootPath

    Public Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True ''Prevents flickering.
    End Sub

    ''' <summary>
    ''' When no handler is attached, RaiseEvent does nothing, so these wrappers are harmless to call
    ''' before wiring.
    ''' </summary>
    Public Sub RaiseEvent_SearchPlugins(ByVal str1 As String)
        RaiseEvent SearchPlugins(str1)
    End Sub
    Public Sub RaiseEvent_Initiate()
        RaiseEvent Initiate()
    End Sub

    Public Sub RaiseEvent_OpenCalendarMonthView(ByVal st As Boolean)
        RaiseEvent OpenCalendarMonthView(st)
    End Sub

    Public Sub RaiseEvent_AddReminderFromChat(userr As String, msg As String, title As String, chatkey As String, MsgReminder As String)
        RaiseEvent AddReminderFromChat(userr, msg, title, chatkey, MsgReminder)
    End Sub

    Public Sub RaiseEvent_SearchOpen()
        RaiseEvent SearchOpen()
    End Sub

    Public Sub RaiseEvent_HideTitle()
        RaiseEvent HideTitle()
    End Sub

    ''' <summary>
    ''' Forwards the caller's own KeyEventArgs, so a handler that sets Handled changes the object
    ''' the caller then inspects.
    ''' </summary>
    Public Sub RaiseEvent_SearchKeydown(ByVal sender As Object, ByVal e As KeyEventArgs)
        RaiseEvent SearchKey(sender, e)
    End Sub

    Public Sub RaiseEvent_FocusList()
        RaiseEvent FocusList()
    End Sub

    Public Sub RaiseEvent_EnableToolTip()
        RaiseEvent EnableToolTip()
    End Sub

    Public Sub RaiseEvent_DisableToolTip()
        RaiseEvent DisableToolTip()
    End Sub

End Class

Public Enum GetWindow_Cmd As UInteger
    GW_HWNDFIRST = 0
    GW_HWNDLAST = 1
    GW_HWNDNEXT = 2
    GW_HWNDPREV = 3
    GW_OWNER = 4
    GW_CHILD = 5
    GW_ENABLEDPOPUP = 6
End Enum

''' <summary>
''' Sequential layout keeps fields in declared order, so the structure marshals field by field to
''' the native app bar layout; cbSize is expected to hold its marshalled size.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure APPBARDATA
    Public cbSize As Integer
    Public hWnd As IntPtr
    Public uCallbackMessage As UInteger
    Public uEdge As UInteger
    Public rc As RECT
    Public lParam As Integer
End Structure

''' <summary>
''' Values follow the Win32 non-client hit-test codes returned for WM_NCHITTEST; the two negative
''' entries sit below HTNOWHERE.
''' </summary>
Public Enum HitTestValues
    HTERROR = -2
    HTTRANSPARENT = -1
    HTNOWHERE = 0
    HTCLIENT = 1
    HTCAPTION = 2
    HTSYSMENU = 3
    HTGROWBOX = 4
    HTMENU = 5
    HTHSCROLL = 6
    HTVSCROLL = 7
    HTMINBUTTON = 8
    HTMAXBUTTON = 9
    HTLEFT = 10
    HTRIGHT = 11
    HTTOP = 12
    HTTOPLEFT = 13
    HTTOPRIGHT = 14
    HTBOTTOM = 15
    HTBOTTOMLEFT = 16
    HTBOTTOMRIGHT = 17
    HTBORDER = 18
    HTOBJECT = 19
    HTCLOSE = 20
    HTHELP = 21
End Enum
End Namespace
