' Links sticky note windows to stored notes, and provides a TextBox that shows shortened text and
' a WebBrowser that keeps an HTML undo list. Util.StickyNotesForms is the shared table of open
' StickyNotes windows. Its keys are message IDs with a "Note_" prefix added by ToKey and removed
' by ToMessageID, and StickyHelper looks windows up there before acting on them. Most StickyHelper
' methods catch exceptions and pass them to LogData. GetNotesMessage discards them and returns
' Nothing.
Imports System.ComponentModel
Imports BELREDOR.User
Imports BELREDOR.OMDB
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports System.Drawing.Imaging


#Region "Helper"
Public Class StickyHelper
    ''' <summary>
    ''' Takes a window key, not a message ID, and strips the prefix before saving position, size,
    ''' color and lock state for that note.
    ''' </summary>
    Shared Sub SaveSticky(ByVal key As String, ByVal isSticky As Boolean, ByVal x As Integer, y As Integer, ByVal w As Integer, ByVal h As Integer, _
                          ByVal color As String, ByVal islockedsticky As Boolean)
        Try
            NotesModule.OMDB.UpdateStickyNotes(ToMessageID(key), isSticky, x, y, w, h, color, islockedsticky)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the raw message ID. If the lookup or the Description access throws, for example when
    ''' no note matches, the function falls through and returns Nothing.
    ''' </summary>
    Shared Function GetNotesMessage(ByVal msgid As String) As String
        Try
            Return NotesModule.OMDB.GetNoteByMessageID(msgid).Description
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Like SaveSticky, converts the window key to a message ID before storing the text.
    ''' </summary>
    Shared Sub SaveStickyMessage(ByVal key As String, ByVal description As String)
        Try
            NotesModule.OMDB.UpdateStickyNotesMessage(ToMessageID(key), description)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Shared Sub CloseStickyForms()
        Try
            ' The first key is read again on each pass, and the loop ends only when the table is
            ' empty. Each close must therefore take its entry out of Util.StickyNotesForms, or the
            ' loop keeps closing the same key.
            While Util.StickyNotesForms.Keys.Count > 0
                CloseStickyForms(CType(Util.StickyNotesForms.Keys(0), String))
            End While
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Shared Sub CloseStickyForms(ByVal key As String)
        Try
            ' The Hashtable indexer yields Nothing for an absent key, so an unknown key does
            ' nothing.
            Dim sticky As StickyNotes = CType(Util.StickyNotesForms(key), StickyNotes)
            If sticky IsNot Nothing Then
                sticky.CloseStickyNotes(True, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates at most one taskbar, held in STICKY_NOTES_TASK. Without show=True it is created only
    ''' when the current user has a note explicitly flagged as sticky.
    ''' </summary>
    Shared Sub ShowSticky(Optional ByVal show As Boolean = False)
        Try
            If STICKY_NOTES_TASK Is Nothing Then
                If show = False AndAlso CheckStickyNotes() = False Then Exit Sub
                STICKY_NOTES_TASK = New StickyTaskBar
                STICKY_NOTES_TASK.Show()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True at the first note whose flag is exactly True. With no user, no list or no such
    ''' note it returns False. On an exception it falls through to the default False.
    ''' </summary>
    Shared Function CheckStickyNotes() As Boolean
        Try
            Dim usr As UserInfo = UserServices.GetCurrentUser
            If usr Is Nothing Then Return False
            Dim lst As List(Of OMDB.DTO.Notes) = NotesModule.OMDB.GetNotesList(usr.UserId, "", usr.Name)
            If lst IsNot Nothing Then
                For Each item As OMDB.DTO.Notes In lst
                    If item.IsStickyNotes = True Then Return True
                Next
            End If
            Return False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Shared Sub ShowStickyNotes()
        Try
            Dim usr As UserInfo = UserServices.GetCurrentUser
            If usr Is Nothing Then Exit Sub
            Dim lst As List(Of OMDB.DTO.Notes) = NotesModule.OMDB.GetNotesList(usr.UserId, "", usr.Name)
            If lst IsNot Nothing Then
                For Each item As OMDB.DTO.Notes In lst
                    ' GetValueOrDefault(True) treats a note with no sticky flag as sticky and
                    ' shows it. CheckStickyNotes, by contrast, counts only an explicit True,
                    ' because comparing an unset Nullable with True gives Nothing, which If treats
                    ' as False.
                    If item.IsStickyNotes.GetValueOrDefault(True) Then
                        ShowStickyNotes(item.MessageID, item.IsLockedStickyNotes, False, item.MsgFormat)
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when a window for this note is already in the table, True after opening a new
    ''' one, and False by default if anything throws.
    ''' </summary>
    Shared Function ShowStickyNotes(ByVal messageID As String, ByVal islocked As Boolean, Optional ByVal Sharednotes As Boolean = False, Optional ByVal txtformat As String = "") As Boolean
        Try
            Dim k As String = ToKey(messageID)
            If CType(Util.StickyNotesForms(k), StickyNotes) IsNot Nothing Then Return False
            Dim tmpSticky = New StickyNotes(k, Sharednotes, islocked, txtformat)
            tmpSticky.Show()
            tmpSticky.BringToFront()
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Expects the window key, for example "Note_42", not the bare message ID.
    ''' </summary>
    Shared Sub UpdateStickyNotes(ByVal key As String, ByVal title As String, ByVal description As String, ByVal txtformat As String)
        Try
            Dim sticky As StickyNotes = CType(Util.StickyNotesForms(key), StickyNotes)
            If sticky Is Nothing Then Exit Sub
            sticky.AssignNotesValues(title, description, txtformat)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ToKey("42") gives "Note_42", and ToMessageID reverses it. Replace removes every occurrence
    ''' of "Note_", so the round trip holds only for IDs that do not contain that text.
    ''' </summary>
    Shared Function ToKey(ByVal key As String) As String
        Return String.Format("Note_{0}", key)
    End Function

    Shared Function ToMessageID(ByVal key As String) As String
        Return key.Replace("Note_", "")
    End Function
End Class

#End Region

#Region "TextboxEllipsis"
''' <summary>
''' Stores the full text in longText and a compacted form sized to the control in shortText. It
''' shows the full text while focused and the short text otherwise, and a tooltip always carries the
''' full text.
''' </summary>
Public Class TextBoxEllipsis
    Inherits TextBox

    Private longText, shortText As String
    Private ellipsiss As EllipsisFormat
    Private fullTextToolTip As ToolTip = New ToolTip

    ''' <summary>
    ''' Occurs when AutoEllipsis property is changed
    ''' </summary>
    <Category("Property Changed")> _
    <Description("Event raised when the value of AutoEllipsis property is changed on Control")> _
    Public Event AutoEllipsisChanged As EventHandler

    ''' <summary>
    ''' Control value
    ''' </summary>
    ''' <returns>The Text associated with this control</returns>
    ''' <remarks>Return ellipsis text when not has focus, otherwise the value</remarks>
    Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' Clears the two lowest flag bits, sets End, then adds Word. If this changes
            ' AutoEllipsis, its setter re-enters this setter with the old full text. On that inner
            ' pass the flags are already set, so the recursion stops after one level. Only then is
            ' longText replaced by value.
            Me.AutoEllipsis = (Me.AutoEllipsis And Not 3) Or EllipsisFormat.[End]
            Me.AutoEllipsis = Me.AutoEllipsis Or EllipsisFormat.Word

            longText = value
            shortText = Ellipsis.Compact(longText, Me, Me.AutoEllipsis)

            'Display ToolTip to its FullText
            fullTextToolTip.SetToolTip(Me, longText)

            MyBase.Text = If(Me.Focused, longText, shortText)
        End Set
    End Property

    ''' <summary>
    ''' The width has changed, so the text is compacted again to fit. This is skipped while focused
    ''' because the full text is shown then.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)

        If Not Me.Focused Then
            Me.Text = Me.FullText
        End If
    End Sub

    ''' <summary>
    ''' The base text is set before the focus handlers run, so they already see the full text.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.Text = Me.FullText
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        MyBase.OnLostFocus(e)

        ' Running the text through the setter again makes anything typed while focused the new
        ' full text, then compacts it for display.
        Me.Text = MyBase.Text
    End Sub

    ''' <summary>
    ''' The original text of the control
    ''' </summary>
    ''' <returns>the original text of the control</returns>
    <Browsable(False)> _
    Public Overridable ReadOnly Property FullText() As String
        Get
            Return longText
        End Get
    End Property

    ''' <summary>
    ''' The ellipsis text
    ''' </summary>
    ''' <returns>the text if is ellipsis</returns>
    <Browsable(False)> _
    Public Overridable ReadOnly Property EllipsisText() As String
        Get
            Return shortText
        End Get
    End Property

    ''' <summary>
    ''' Gets a value that indicates whether the text is larger than the width of the control
    ''' </summary>
    ''' <returns>true if the text is ellipsis</returns>
    <Browsable(False)> _
    Public Overridable ReadOnly Property IsEllipsis() As Boolean
        Get
            Return (longText <> shortText)
        End Get
    End Property

    ''' <summary>
    ''' Format to control ellipsis when the text is larger than control width
    ''' </summary>
    ''' <returns>Enumeration AutoEllipsis values that represents control ellipsis format</returns>
    <Category("Behavior")> _
    <Description("Define ellipsis format and alignment when text exceeds the width of the control")> _
    Public Overridable Property AutoEllipsis() As EllipsisFormat
        Get
            Return ellipsiss
        End Get
        Set(ByVal value As EllipsisFormat)
            ' Setting the same value does nothing and raises no event. This is what ends the
            ' re-entry from the Text setter.
            If ellipsiss <> value Then
                ellipsiss = value
                Me.Text = Me.FullText

                OnAutoEllipsisChanged(EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises the <see cref="E:AutoEllipsisChanged" /> event.
    ''' </summary>
    ''' <param name="e">An  <see cref="T:System.EventArgs" /> that contains the event data.</param>
    Protected Sub OnAutoEllipsisChanged(ByVal e As EventArgs)
        RaiseEvent AutoEllipsisChanged(Me, e)
    End Sub
End Class
#End Region
#Region "Util"

Friend NotInheritable Class Util
    ''' <summary>
    ''' Shared by the whole application. Keys are ToKey strings and values are StickyNotes windows.
    ''' </summary>
    Public Shared StickyNotesForms As New Hashtable

    Public Sub New()

    End Sub
End Class
#End Region

#Region "WebBrowser"


''' <summary>
''' Keeps an undo list of snapshots of the document body HTML. AddUndo appends a snapshot and Undo
''' restores an earlier one.
''' </summary>
Public Class WebBrowserExUndo
    Inherits WebBrowser

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' The list exists only once the control is created. Earlier calls to AddUndo, ClearUndo or
        ' Undo throw on the null list, and the exception is logged.
        storage = New List(Of String)

    End Sub


    ''' <summary>
    ''' Set while Undo restores HTML, so any AddUndo call made during the restore does not record
    ''' the restored state as a new snapshot.
    ''' </summary>
    Dim ignoreChange As Boolean = False
    Public storage As List(Of String) = Nothing


    Public Sub AddUndo()
        Try
            If ignoreChange Then Exit Sub
            storage.Add(Me.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ClearUndo()
        Try
            storage.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Undo()
        Try
            If storage.Count >= 1 Then
                ignoreChange = True
                ' With one entry it is restored and the list empties. With more, the entry before
                ' the last is restored and the newest is removed. For example [A,B,C] restores B
                ' and leaves [A,B].
                If storage.Count = 1 Then
                    Me.Document.Body.InnerHtml = storage(storage.Count - 1)
                    storage.RemoveAt(storage.Count - 1)
                Else
                    Me.Document.Body.InnerHtml = storage(storage.Count - 2)
                    storage.RemoveAt(storage.Count - 1)
                End If
                ignoreChange = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Sets painting styles on the control: full painting in WM_PAINT, redraw on resize,
    ''' transparent back color, double buffering and user painting.
    ''' </summary>
    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
        ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or _
        ControlStyles.OptimizedDoubleBuffer Or _
        ControlStyles.UserPaint, True)
    End Sub
End Class


#End Region
