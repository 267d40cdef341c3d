' Details is a bordered plug-in window that other plug-in forms build on, implementing IPlugin so
' a host can manage it by Key. It declares the events that subclasses and the host handle, plus
' public Raise methods so outside code can fire them. Saving goes through a Validator event before
' Save is raised, and the CloseTabValidator event decides whether the tab may close. Closing the
' tab and finding a fresh list form are both delegated to the host held in _host.
Imports BELREDOR

Namespace BELREDOR.Plugin
Public Class Details : Inherits frmBorder : Implements IPlugin

#Region "Events"

    Public Event Initiate()
    Public Event AfterShown()
    Public Event Save(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event Cancel(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event Validator(ByVal sender As Object, ByVal args As ValidateEventArgs)
    Public Event CloseTabValidator(ByVal args As ValidateEventArgs)
    Public Event EnablePanelForDragDrop(ByVal state As Boolean)
    Public Event ActivePluginForm(ByVal key As String)
    Public Event DeactivePluginForm(ByVal key As String)
    Public Event DoggleSpellCheck()
    Public Event BeforeClose()
    Public Event SetMoveTabNotification(ByVal className As String, ByVal newTabCount As Integer, ByVal containsMoreTab As Boolean, ByVal containsNewTab As Boolean)

#End Region

#Region "Implements"
    Public Property Key As String Implements IPlugin.Key
    Public Property ImageKey As String Implements IPlugin.ImageKey
    Public Property SelectedUserKey As String Implements IPlugin.SelectedUserKey
    Public Property TaskbarNotification As Boolean Implements IPlugin.TaskbarNotification
    Public Property TabImage As Image Implements IPlugin.TabImage
    Public Property TabImageName As String Implements IPlugin.TabImageName
    Public Property PluginName As String Implements IPlugin.PluginName
    Public Property BodyHeight As Integer Implements IPlugin.BodyHeight
    Public Property CloseMeOnly As Boolean Implements IPlugin.CloseMeOnly
    Public Property CreatedDate As Date Implements IPlugin.CreatedDate
    Public Property IsPopupView As Boolean Implements IPlugin.IsPopupView

    Protected Property _host As BELREDOR.Plugin.IPluginHost Implements BELREDOR.Plugin.IPlugin.Host
#End Region

#Region "Declaration"
    Public Sub RaiseAfterShown()
        RaiseEvent AfterShown()
    End Sub
    Public Sub RaiseEnablePanelForDragDrop(ByVal st As Boolean)
        RaiseEvent EnablePanelForDragDrop(st)
    End Sub
    Public Sub RaiseDoggleSpellCheck()
        RaiseEvent DoggleSpellCheck()
    End Sub
    Public Sub RaiseBeforeClose()
        RaiseEvent BeforeClose()
    End Sub
    Public Sub RaiseActivePluginForm(ByVal key As String)
        RaiseEvent ActivePluginForm(key)
    End Sub
    Public Sub RaiseDeactivePluginForm(ByVal key As String)
        RaiseEvent DeactivePluginForm(key)
    End Sub
    Public Sub RaiseEvent_Initiate()
        RaiseEvent Initiate()
    End Sub
    Public Sub RaiseSetMoveTabNotification(ByVal className As String, ByVal newTabCount As Integer, ByVal containsMoreTab As Boolean, ByVal containsNewTab As Boolean)
        RaiseEvent SetMoveTabNotification(className, newTabCount, containsMoreTab, containsNewTab)
    End Sub
    ''' <summary>
    ''' Cancel handlers run before the form is closed and disposed, so they can still read its
    ''' fields; afterwards the form cannot be shown again.
    ''' </summary>
    Public Sub RaiseEvent_Cancel(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Cancel(sender, e)
        Me.Close()
        Me.Dispose(True)
    End Sub
    ''' <summary>
    ''' All Validator handlers share one ValidateEventArgs, and Save is raised only if IsValid is
    ''' true once they have all run. On failure the error text is shown only when it is non-empty,
    ''' so a failing handler with a blank message stops the save without any alert.
    ''' </summary>
    Public Sub RaiseEvent_Save(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim args As New ValidateEventArgs
        RaiseEvent Validator(sender, args)
        If args.IsValid Then
            RaiseEvent Save(sender, e)
        Else
            If Not String.IsNullOrEmpty(args.ErrorMessage) Then
                MsgBox(args.ErrorMessage)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The result is whatever the CloseTabValidator handlers leave in IsValid; with no handler
    ''' attached it is the default of ValidateEventArgs. showAlert is only passed through, so each
    ''' handler chooses whether to warn the user.
    ''' </summary>
    Public Function CanCloseTab(Optional ByVal showAlert As Boolean = False) As Boolean
        Dim args As New ValidateEventArgs
        args.ShowAlert = showAlert
        RaiseEvent CloseTabValidator(args)
        Return args.IsValid
    End Function
    ''' <summary>Closes this window's tab in the client program.</summary>
    Public Sub CloseTab()
        _host.CloseTab(Key, False)
    End Sub
    ''' <summary>
    ''' A minimized window is restored to maximized when lblMax.Tag is "Max", and to normal
    ''' otherwise, before it is brought forward. Any exception is swallowed, so a call on a disposed
    ''' form does nothing.
    ''' </summary>
    Public Sub SetMeActive()
        Try
            If WindowState = FormWindowState.Minimized Then
                If lblMax.Tag = "Max" Then
                    WindowState = FormWindowState.Maximized
                Else
                    WindowState = FormWindowState.Normal
                End If
            End If
            Activate()
            BringToFront()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Props"
    Private _list As List
    ''' <summary>The list form of this window's plug-in. The host makes a list anew when its tab is shown again, so once
    ''' the one given was closed, the one shown is fetched from the host (as frmAddReminder does) so the update still lands.</summary>
    Public Property _listForm As List
        Get
            ' When the host is Nothing or returns Nothing, the type check fails and the disposed
            ' list is kept. A shown list of another type is also ignored.
            If _list IsNot Nothing AndAlso _list.IsDisposed Then
                Dim shown = _host?.GetListForm()
                If shown?.GetType() Is _list.GetType() Then _list = shown
            End If
            Return _list
        End Get
        Set(value As List)
            _list = value
        End Set
    End Property
    Protected Property _defaultView As Boolean
    Protected Property _rootPath As String Implements IPlugin.RootPath
#End Region

    Sub New()
        MyBase.New()
        InitializeComponent()
        ' Double buffering limits flicker from the full repaint done on every resize.
        Me.DoubleBuffered = True
    End Sub

#Region " Event Handlers "

    Private Sub Details_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' The guard skips disposal when the form is already disposed.
            If Not Me.IsDisposed Then
                Me.Dispose(True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Details_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Invalidating the whole form repaints all of it, not just the newly exposed area.
        Me.Invalidate()
    End Sub

#End Region

#Region " Draft "
    ''' <summary>
    ''' The base form keeps no draft, so it returns an empty string and SetDraftText ignores its
    ''' argument. Subclasses override both to save and restore unsaved text.
    ''' </summary>
    Public Overridable ReadOnly Property DraftText As String
        Get
            Return String.Empty
        End Get
    End Property
    Public Overridable Sub SetDraftText(ByVal text As String)
    End Sub
#End Region

End Class
End Namespace
