' Runs the ticket list form's search box. Arrow and Enter keys are passed to script functions in
' the suggestion window's web document while that window is open. Enter starts one of three
' searches: a date search, a field search when the text has a colon and field mode is on, or a
' free-text search. Free-text searches swap the main grid for the filter grid, and matches are
' loaded twenty per page from the ticket collection. Module-level state in ModCommon
' (SEARCH_FIELD, SEARCH_FIELD_VAL and the search page count) ties the key handler, the text-change
' handler and field requests together.
Imports BELREDOR.Common

Imports System.Runtime.InteropServices
Imports System.Media
Imports System.Net.NetworkInformation
Imports BELREDOR.Packet
Imports BELREDOR.Plugin

Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft


Partial Public Class TicketList
    Inherits Form

#Region "Variable"
    Dim _userLetterColor As String() = New String(11) {}
    Dim _scrollbarToggleValue As Integer = -1


#End Region

    ''' <summary>
    ''' Double buffering is turned on for the form, for every child control and for both grids
    ''' before the view flag is stored.
    ''' </summary>
    Public Sub New(ByVal isDefaultView As Boolean)
        InitializeComponent()
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvFilterTicket)
        Moddoublebuffer.DoubleBuffered(dgvTicket)
        _isDefaultView = isDefaultView
    End Sub


#Region "Search"
    ''' <summary>
    ''' txtSearch_KeyDown
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        ' Escape closes the search box. Up and Down move the suggestion menu. Enter picks the
        ' highlighted suggestion, clears the filter grid and then runs the search that fits the
        ' text.
        Try
            Dim DateFormat = "MM/dd/yyyy"
            If e.KeyCode = Keys.Escape Then
                HideSearchBox()
            ElseIf e.KeyCode = Keys.Down Then
                If _tSearch IsNot Nothing Then
                    ' Suppressing the key stops the caret from moving in the text box while the
                    ' arrow moves the menu.
                    e.SuppressKeyPress = True
                    _tSearch.webSearch.Document.InvokeScript("selectdownmenu")
                End If
            ElseIf e.KeyCode = Keys.Up Then
                If _tSearch IsNot Nothing Then
                    e.SuppressKeyPress = True
                    _tSearch.webSearch.Document.InvokeScript("selectupmenu")
                End If
            ElseIf e.KeyCode = Keys.Enter Then
                If _tSearch IsNot Nothing Then
                    _tSearch.webSearch.Document.InvokeScript("selectmenu")
                End If
                dgvFilterTicket.Rows.Clear()
                ' IsDate accepts many culture formats, but only text that exactly matches
                ' MM/dd/yyyy is searched. A date typed with dashes passes IsDate, fails the exact
                ' parse and shows the invalid-format message.
                If IsDate(txtSearch.TBox.Text) Then
                    Dim dtNewDt As DateTime
                    If DateTime.TryParseExact(txtSearch.TBox.Text, DateFormat, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtNewDt) Then
                        OnSearchTickets(txtSearch.TBox.Text)
                    Else
                        MessageBox.Show(ModCommon.ChangeLanguageForText("Invalid Date Format"))
                    End If
                Else

                    ' In field mode, the segment after the first colon becomes the field value and
                    ' the box is rewritten with that segment trimmed, so "status: open" becomes
                    ' "status:open". Each new field search starts again from page zero.
                    If ModCommon.SEARCH_FIELD = True Then
                        ModCommon.DCLIENT.SearchPageCount = 0
                        If txtSearch.TBox.Text.Contains(":") AndAlso Not Split(Me.txtSearch.TBox.Text, ":")(1) = ModCommon.SEARCH_FIELD_VAL Then
                            ModCommon.SEARCH_FIELD_VAL = Split(Me.txtSearch.TBox.Text, ":")(1)
                        End If

                        If txtSearch.TBox.Text.Contains(":") Then
                            AssignSearchValue(Split(txtSearch.TBox.Text, ":")(0) & ":" & _
                                                              Trim(Split(txtSearch.TBox.Text, ":")(1)))
                        End If

                        RequestSearchFieldTicket(ModCommon.SEARCH_FIELD_TYPE, ModCommon.SEARCH_FIELD_VAL)
                    Else
                        OnSearchTickets(txtSearch.TBox.Text)

                    End If
                    ' The suggestion window is closed only after a non-date search has been
                    ' started.
                    If _tSearch IsNot Nothing Then
                        _tSearch.Close()
                    End If

                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Skips searchpageno*20 case-insensitive matches on subject or body, then adds up to 20. With
    ''' 45 matches, page 1 adds matches 21 to 40 and stops with totcount 40, which is less than 45,
    ''' so the more label shows. Page 2 adds 41 to 45, totcount ends at 45 and both labels are
    ''' hidden.
    ''' </summary>
    Private Sub LoadSearchticket(ByVal searchText As String)
        Try

            Dim totcount As Integer = 0
            Dim addcount As Integer = 0
            Dim pagecount As Integer = searchpageno * 20

            Dim targ = (From tkt In TicketCollections.GetTickets()
                Where tkt.Subject.ToUpper.Contains(searchText.ToUpper) OrElse tkt.MessageBody.ToUpper.Contains(searchText.ToUpper)).ToList()

            searchtotalcount = targ.Count
            For Each ticket As ServerTicket In targ
                totcount += 1

                If pagecount < totcount Then
                    addcount += 1
                    AddFilterTicketToGrid(ticket)
                    If addcount = 20 Then
                        Exit For
                    End If
                End If
            Next
            SortFilterGrid()

            If totcount < searchtotalcount Then
                ToggleMoreLabel(True)
            Else
                ToggleLoadingLabel(False)
                ToggleMoreLabel(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' OnSearchTickets
    ''' </summary>
    Private Sub OnSearchTickets(ByVal searchText As String)
        ' For non-blank text, the main grid, desktop panel and no-ticket label are hidden and the
        ' filter grid is shown. The text is stored in _newSearchValue before the request is made.
        ' Blank text restores the normal view only if the filter grid is showing.
        Try

            If Not searchText.Trim.Equals("") Then
                dgvFilterTicket.Rows.Clear()
                dgvTicket.Visible = False
                PnlDeskTop.Visible = False
                lblNoTicket.Visible = False
                dgvFilterTicket.Visible = True
                _newSearchValue = searchText
                dgvFilterTicket.BringToFront()
                ToggleSearchingLabel(True)
                RequestSearchTicket()
            Else
                If dgvFilterTicket.Visible = True Then
                    HideFilterTickets()

                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' lblCloseSearch_Click
    ''' </summary>
    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        HideSearchBox()
    End Sub

    ''' <summary>
    ''' The close label appears on focus. When focus leaves, it is hidden only if the box still
    ''' shows its watermark text.
    ''' </summary>
    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = True
    End Sub

    ''' <summary>
    ''' lblCloseSearch_MouseLeave
    ''' </summary>
    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        ' Leaving the label restores the normal close image, and hovering over it swaps in the
        ' highlighted one.
        lblCloseSearch.Image = My.Resources.closegc
    End Sub
    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub
    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = Not (txtSearch.TBox.Text.Trim.Equals(txtSearch.WaterMarkText))
    End Sub

    ''' <summary>
    ''' ChecktextboxRTL
    ''' </summary>
    Private Sub ChecktextboxRTL(ByVal txtbox As FlatTextBox, Optional ByVal isFullRTL As Boolean = False)
        ' Changing RightToLeft can select the text. If nothing was selected before the change, the
        ' selection is cleared afterwards. Errors are ignored here.
        Try
            Dim dir As RightToLeft = CheckRTL(txtbox.TBox.Text, isFullRTL)
            If (Not txtbox.TBox.RightToLeft = dir) Then
                Dim selectionlength As Int16 = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = dir
                If (selectionlength = 0 AndAlso txtbox.TBox.SelectionLength > 0) Then
                    txtbox.TBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' txtSearch_TextChanged
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)
        Try
            Dim searchText As String = txtSearch.TBox.Text.Trim()

            ' The placeholder text is skipped so it never triggers a search.
            If searchText.Equals("Search Ticket") Then
                Exit Sub
            End If
            ' Text direction is rechecked only when the box is empty or holds one character, so
            ' the first character typed sets the direction.
            If searchText = "" OrElse searchText.Length = 1 Then
                If searchText = "" Then
                    ' Emptying the box leaves field mode, resets paging, and clears and closes the
                    ' suggestion window.
                    ModCommon.SEARCH_FIELD = False
                    ModCommon.DCLIENT.SearchPageCount = 0
                    If _tSearch IsNot Nothing Then
                        _tSearch.searchvalue("")
                        _tSearch.Close()
                    End If
                End If

                ChecktextboxRTL(txtSearch)
            End If

            If Not searchText.Contains(":") Then
                ModCommon.SEARCH_FIELD = False

            End If

            ' The suggestion window reopens only for non-empty text outside field mode, so typing
            ' after a colon in field mode does not reopen it.
            If Not String.IsNullOrEmpty(searchText) AndAlso ModCommon.SEARCH_FIELD = False Then
                OpenSearchWindow()


            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AssignSearchValue(ByVal st As String)
        Try
            txtSearch.TBox.Text = st
            ' The caret is moved to the end so that further typing appends to the assigned value.
            txtSearch.TBox.SelectionStart = txtSearch.TBox.Text.Length
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Language"

    ''' <summary>
    ''' ChangeLanguage
    ''' </summary>
#End Region

End Class
