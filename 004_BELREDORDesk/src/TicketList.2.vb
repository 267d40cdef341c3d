' Handles the ticket-search part of the ticket list form. Keystrokes in the search box either
' drive an embedded autocomplete page or start a search, which is a free-text search or, when
' field mode is on, a "name:value" field search. A free-text search swaps the main grid for the
' filter grid, resets the page number and requests results. LoadSearchticket then fills the filter
' grid from the local ticket collection, twenty matches per page. The searchpageno and
' searchtotalcount fields carry the paging state between those calls, and the remaining handlers
' manage the close "x" label and right-to-left switching of the box.
Imports Newtonsoft
Imports BELREDOR.Common
Imports BELREDOR.PacketHandler
Imports BELREDOR.User
Imports System.Globalization

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upper bound 11 makes a twelve-element array.
    ''' </summary>
    Private _userLetterColor(11) As String

    Dim shownewtab As Boolean = False
    ''' <summary>
    ''' Add double buffer just so it does not flick
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal isDefaultView As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        ' The form itself is double-buffered above, and this extends the same buffering to its
        ' child controls.
        DoubleBufferedToAllControls(Me)

        ' Both grids are buffered again explicitly, since they are the controls that repaint most
        ' while rows are added.
        Moddoublebuffer.DoubleBuffered(dgvFilterTicket)
        Moddoublebuffer.DoubleBuffered(dgvTicket)

        _isDefaultView = isDefaultView
    
    End Sub

    Private tabslots As Integer = 3
    Private buttoncount As Integer = 7

    Private _mrow As Integer = -1
    Private _lastUpdatedOnDate As DateTime = #1/1/1900#
    Public arrowclick As Boolean = False
    Private tickettooltipdisplay As Integer = -1
    Private _selrindex As Integer = -1
    Private _selindex As Integer = -1
    Private _beforeSelIndex As Integer = -1
    ''' <summary>
    ''' Number of matches from the last local search; LoadSearchticket compares it with how far it
    ''' read to decide whether more pages remain.
    ''' </summary>
    Private searchtotalcount As Integer = 0
    ''' <summary>
    ''' Zero-based page of search results; each page is twenty rows, and OnSearchTickets resets it
    ''' to zero for every new search.
    ''' </summary>
    Private searchpageno As Integer = 0
    Private _isAutoLoadingMore As Boolean = False
    Private _scrollbarToggleValue As Short = -1

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            Dim format As String = "MM/dd/yyyy"
            Dim retdate As DateTime
            If e.KeyCode = Keys.Escape Then
                HideSearchBox()
            ElseIf e.KeyCode = Keys.Down Then
                ' Up/Down only move the autocomplete highlight when that window exists;
                ' suppressing the key keeps the caret in the text box still.
                If _tSearch IsNot Nothing Then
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
                    'if searing autocomplete enable key is press select item in list
                    _tSearch.webSearch.IfNotNull(Sub(web) web.Document.InvokeScript("selectmenu"))
                End If

                ' The grid is cleared before any branch runs, so an invalid date also leaves it
                ' empty.
                dgvFilterTicket.Rows.Clear()
                ' IsDate accepts loose formats, so the exact parse enforces two-digit month and
                ' day with a four-digit year; a single-digit month passes IsDate but shows the
                ' error.
                If IsDate(txtSearch.tBox.Text) Then

                    If DateTime.TryParseExact(txtSearch.tBox.Text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, retdate) Then
                        OnSearchTickets(txtSearch.tBox.Text)
                    Else
                        MessageBox.Show(ChangeLanguageForText("Invalid Date Format"))
                    End If

                Else
                    If SEARCH_FIELD Then
                        DCLIENT.SearchPageCount = 0
                        ' In field mode the text after the first colon becomes the field value,
                        ' replacing the stored value only when it differs.
                        If txtSearch.tBox.Text.Contains(":") AndAlso Not Split(txtSearch.tBox.Text, ":")(1) = SEARCH_FIELD_VAL Then
                            SEARCH_FIELD_VAL = Split(txtSearch.tBox.Text, ":")(1)
                        End If

                        If txtSearch.tBox.Text.Contains(":") Then
                            ' The box is rewritten as "name:value" with spaces trimmed around the
                            ' value, and the caret is moved to the end.
                            AssignSearchValue(Split(txtSearch.tBox.Text, ":")(0) & ":" & Trim(Split(txtSearch.tBox.Text, ":")(1)))
                        End If
                        RequestSearchFieldTicket(SEARCH_FIELD_TYPE, SEARCH_FIELD_VAL)
                    Else
                        OnSearchTickets(txtSearch.tBox.Text)
                    End If
                    If _tSearch IsNot Nothing Then
                        _tSearch.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadSearchticket(ByVal searchText As String)
        Try

            Dim index As Integer = 0
            Dim addedCount As Integer = 0
            Dim startindex As Integer = 0
            ' Page two (searchpageno = 1) starts at 20, so only matches 21 to 40 are added.
            startindex = searchpageno * 20
            ' Subject, usernames and searchText are all lowered for those three, so they match in
            ' any case. Comments and tags match in any case.
            Dim filteredItems As List(Of ServerTicket) = TicketCollections.GetTickets.Where(Function(s) (s.Subject IsNot Nothing AndAlso s.Subject.ToLower.Contains(searchText.ToLower)) OrElse s.AssigneeUser.Username.ToLower.Contains(searchText.ToLower) OrElse s.CreatorUser.Username.ToLower.Contains(searchText.ToLower) OrElse s.Comments.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse s.Tags.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            searchtotalcount = filteredItems.Count
            For Each ticket As ServerTicket In filteredItems

                index = index + 1
                ' Because index is counted before this test, the match at position startindex + 1
                ' is the first one added.
                If startindex < index Then
                    addedCount = addedCount + 1
                    AddFilterTicketToGrid(ticket)

                    ' The loop stops after twenty rows, leaving index at the last match read.
                    If addedCount = 20 Then
                        Exit For
                    End If
                End If

            Next
            SortFilterGrid()
            ' With 50 matches on page two the loop stops at index 40, and 40 < 50 shows the "more"
            ' label; with 30 matches it runs to 30, and both labels are hidden.
            If index < searchtotalcount Then
                ToggleMoreLabel(True)
            Else
                ToggleLoadingLabel(False)
                ToggleMoreLabel(False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Search ticket
    ''' </summary>
    ''' <param name="searchText"></param>
    ''' <remarks></remarks>
    Private Sub OnSearchTickets(ByVal searchText As String)
        Try
            ' A blank or whitespace-only search does not query; it only leaves the filter view if
            ' that view is showing.
            If Not searchText.Trim.Equals("") Then

                dgvFilterTicket.Rows.Clear()

                ' The main grid, desktop panel and empty-list label are hidden so that only the
                ' filter grid occupies the area.
                dgvTicket.Visible = False
                PnlDeskTop.Visible = False
                lblNoTicket.Visible = False

                dgvFilterTicket.Visible = True
                ' The search text is stored before the request, which takes no argument.
                _newSearchValue = searchText
                dgvFilterTicket.BringToFront()
                SyncSlimScrollBars()
                ToggleSearchingLabel(True)
                searchpageno = 0
                RequestSearchTicket()
            Else
                If Me.dgvFilterTicket.Visible Then
                    HideFilterTickets()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The "x" Clicks
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        'Close search Window
        HideSearchBox()

    End Sub

    ''' <summary>
    ''' Focus on the seach box and "x" appears
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = True
    End Sub

    ''' <summary>
    ''' mouse cursor leave the "x" label
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc
    End Sub
    ''' <summary>
    ''' Mouse cursor hover on the "X"
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub
    ''' <summary>
    ''' Kill "x" when losing focus box empty
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs)
        ' The "x" stays visible after focus leaves unless the box holds only its watermark.
        lblCloseSearch.Visible = Not txtSearch.tBox.Text.Trim.Equals(txtSearch.WaterMarkText)
    End Sub

    ''' <summary>
    ''' Safely change the RTL Mode
    ''' </summary>
    ''' <param name="txtbox"></param>
    ''' <param name="isFullRTL"></param>
    ''' <remarks></remarks>
    Private Sub ChecktextboxRTL(ByVal txtbox As FlatTextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim rtlmode As System.Windows.Forms.RightToLeft = CheckRTL(txtbox.tBox.Text, isFullRTL)
            If txtbox.tBox.RightToLeft <> rtlmode Then
                ' The selection length is saved before changing RightToLeft, because the change
                ' can leave text selected.
                Dim sLength As Int16 = CType(txtbox.tBox.SelectionLength, Int16)
                txtbox.tBox.RightToLeft = rtlmode
                ' A selection that appears only because of the mode change is cleared, so that
                ' typing does not overwrite it.
                If sLength = 0 AndAlso txtbox.tBox.SelectionLength > 0 Then
                    txtbox.tBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)
        Try
            Dim searchText As String = txtSearch.tBox.Text.Trim
            ' The watermark text is not treated as a query.
            If searchText.Equals("Search Ticket") Then
                Exit Sub
            End If

            If searchText = "" OrElse searchText.Length = 1 Then
                ' An emptied box ends field mode, resets the server page count and clears and
                ' closes the autocomplete window.
                If searchText = "" Then
                    'Remove field tag once person remove the "key name: value" search box.
                    SEARCH_FIELD = False
                    DCLIENT.SearchPageCount = 0
                    If _tSearch IsNot Nothing Then
                        _tSearch.searchvalue("")
                        _tSearch.Close()
                    End If
                End If

                'Check if search Box is RTL. If RTL make it RTL Friendly.
                ChecktextboxRTL(txtSearch)

            End If

            ' Field mode requires a colon, so deleting the colon turns it off.
            If Not searchText.Contains(":") Then
                SEARCH_FIELD = False
            End If

            ' The autocomplete window opens only for free text, not while a field search is
            ' active.
            If Not String.IsNullOrEmpty(searchText) AndAlso SEARCH_FIELD = False Then
                OpenSearchWindow()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    Public Sub AssignSearchValue(ByVal st As String)
        Try
            txtSearch.tBox.Text = st
            ' The caret is placed after the last character so that typing continues at the end.
            txtSearch.tBox.SelectionStart = txtSearch.tBox.Text.Length
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
