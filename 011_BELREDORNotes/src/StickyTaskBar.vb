Imports System.ComponentModel
Imports BELREDOR.Common

Public Class StickyTaskBar

    Dim _lastState As FormWindowState
    ''' <summary>
    ''' Windows asks each window with this message, 17, whether the session may end.
    ''' </summary>
    Dim WM_QUERYENDSESSION As Integer = 17
    ''' <summary>
    ''' Windows sends this message, 22, with a zero WParam when the session end is cancelled.
    ''' </summary>
    Dim WM_ENDSESSION As Integer = 22
    ''' <summary>
    ''' Cleared again when the session end is cancelled, so later closes still close the notes.
    ''' </summary>
    Dim _systemShutdown As Boolean = False
    
	Private Sub StickyTaskBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = String.Format(ModCommon.ChangeLanguageForText("Sticky Notes") & " - {0}", PRODUCT_FOLDER_NAME)
            ' Seeded so that only a real change of window state toggles the notes.
            _lastState = Me.WindowState
            StickyHelper.ShowStickyNotes()
        Catch ex As Exception : Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Toggle visibility of all sticky notes.
    ''' </summary>
    Private Sub ToggleSticky()
        Try
            Dim show As Boolean = Me.WindowState <> FormWindowState.Minimized
            For Each key As String In StickyNotesForms.Keys
                DirectCast(StickyNotesForms(key), StickyNotes).Visible = show
            Next
        Catch ex As Exception : Func.LogData(ex)
        End Try
    End Sub
   

    Private Sub StickyTaskBar_ClientSizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.ClientSizeChanged
        Try
            ' Plain resizes also raise this event; only a state change toggles the notes.
            If Me.WindowState <> Me._lastState Then
                Me.ToggleSticky()
                Me._lastState = Me.WindowState
            End If
        Catch ex As Exception : Func.LogData(ex)
        End Try
    End Sub

    Private Sub StickyTaskBar_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Try
            Dim note As StickyNotes = Nothing
            For Each key As String In StickyNotesForms.Keys
                note = CType(StickyNotesForms(key), StickyNotes)
                note.BringToFront()
            Next
            ' Focus lands on the last note enumerated; with no notes, nothing is focused.
            If Not note Is Nothing Then note.webNote.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

  

    ''' <summary>
    ''' Ensures that all sticky notes are closed before the host is closed.
    ''' </summary>
    Private Sub StickyTaskBar_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Try
            If _systemShutdown Then
                Exit Sub
            End If
            ' Walking from the end keeps the indexes valid if closing a note removes its entry.
            For i As Integer = StickyNotesForms.Count - 1 To 0 Step -1
                Dim note As StickyNotes = CType(StickyNotesForms(StickyNotesForms.Keys(i)), StickyNotes)
                If note IsNot Nothing Then note.CloseStickyNotes(False, True)
            Next
        Catch ex As Exception : Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the operating system is shutting down allow the sticky notes host to close all the sticky notes that are open.
    ''' </summary>
    ''' <param name="m">The Windows message.</param>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Set before base handling so that the Closing event that follows already sees it.
        If m.Msg = WM_QUERYENDSESSION Then
            _systemShutdown = True
        ElseIf m.Msg = WM_ENDSESSION AndAlso m.WParam = IntPtr.Zero Then
            _systemShutdown = False
        End If
        MyBase.WndProc(m)
    End Sub
End Class
