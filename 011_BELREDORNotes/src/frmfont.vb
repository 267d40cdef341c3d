' A small pop-up formatting bar for a note editor, applying font, size, bold, italic, underline
' and colour to the current selection in the note's web-browser document through MSHTML
' execCommand. Load fills the combo boxes and takes the document from the owning frmAddNote, with
' _def held true so that setting default values sends no command. Each format handler re-reads the
' selection, creates a text range and runs one command on it. When the bar loses focus, a short
' timer closes and disposes it, unless _closeform has been cleared while the colour dialog is
' open.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.Common.Func


Public Class frmFont

    ''' <summary>
    ''' Owning note form, whose webNote document is edited; it is cleared when the bar is disposed.
    ''' </summary>
    Private _fnote As frmAddNote
    ''' <summary>
    ''' True only while Load sets defaults, so combo changes made there do not format the note.
    ''' </summary>
    Private _def As Boolean
    ''' <summary>
    ''' Cleared while the colour dialog is shown, so the focus it takes does not close the bar.
    ''' </summary>
    Private _closeform As Boolean = True

    ''' <summary>
    ''' Set in Load; if it is Nothing, the font and size handlers do nothing, and the button
    ''' handlers throw and log.
    ''' </summary>
    Private _htmlDocument As IHTMLDocument2
    ''' <summary>
    ''' Non-null only between StartTimer and the first tick, which stops a second timer from being
    ''' created.
    ''' </summary>
    Private _closeTimer As Timer
    ''' <summary>
    ''' Selection and range from the last command; both are fetched again before every command.
    ''' </summary>
    Private _rng As IHTMLTxtRange
    Private _sel As IHTMLSelectionObject

    Public Sub New(ByVal frm As frmAddNote)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _fnote = frm
    End Sub

#Region "Events"
    ''' <summary>
    ''' Removes the handlers that Load attached by hand to the inner combo boxes.
    ''' </summary>
    Private Sub frmFont_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler cboFont.CBox.SelectedValueChanged, AddressOf cboFont_SelectedValueChanged
        RemoveHandler cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectedValueChanged
    End Sub

    Private Sub frmFont_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        AddHandler cboFont.CBox.SelectedValueChanged, AddressOf cboFont_SelectedValueChanged
        AddHandler cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectedValueChanged

        ' Offers every installed font family by name.
        For Each family As FontFamily In FontFamily.Families
            cboFont.CBox.Items.Add(family.Name)
        Next

        ' Keys are the point sizes shown to the user; values are the HTML font sizes 1 to 7 sent
        ' to execCommand, so choosing "18" sends "5".
        Dim fontSizes As New Dictionary(Of String, String)()
        fontSizes.Add("8", "1")
        fontSizes.Add("10", "2")
        fontSizes.Add("12", "3")
        fontSizes.Add("14", "4")
        fontSizes.Add("18", "5")
        fontSizes.Add("24", "6")
        fontSizes.Add("36", "7")
        cboFontSize.CBox.DataSource = New BindingSource(fontSizes, Nothing)
        cboFontSize.CBox.DisplayMember = "Key"
        cboFontSize.CBox.ValueMember = "value"
        Me.Height = 26
        _def = True
        ' Taken from the owner's browser; a document that is not IHTMLDocument2 leaves this
        ' Nothing.
        _htmlDocument = TryCast(_fnote.webNote.Document.DomDocument, IHTMLDocument2)

        ' These defaults are set while _def is true, so they change only the display.
        If cboFontSize.CBox.Text = "" Then
            cboFontSize.CBox.Text = "10"
        End If

        If cboFont.CBox.Text = "" Then
            cboFont.CBox.Text = "Segoe UI"
        End If
        _def = False
    End Sub

    ''' <summary>
    ''' Closing goes through the timer rather than happening directly inside Deactivate.
    ''' </summary>
    Private Sub frmFont_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        If _closeform Then
            StartTimer()
        End If
    End Sub

    ''' <summary>
    ''' The selected item is a KeyValuePair from the bound dictionary; its Value is the HTML size.
    ''' </summary>
    Private Sub cboFontSize_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If _def Then
                Return
            End If
            Dim newFontSize As KeyValuePair(Of String, String) = CType(cboFontSize.CBox.SelectedItem, KeyValuePair(Of String, String))
            Dim fontSize As String = newFontSize.Value
            If _htmlDocument IsNot Nothing Then
                _sel = _htmlDocument.selection
                ' A selection whose range is not a text range makes DirectCast throw, and the
                ' exception is caught and logged.
                _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
                If _rng IsNot Nothing Then
                    _rng.execCommand("fontSize", False, fontSize)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub cboFont_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If _def Then
                Return
            End If

            If _htmlDocument IsNot Nothing Then
                _sel = _htmlDocument.selection
                _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)

                If _rng IsNot Nothing Then
                    ' The font name is sent exactly as shown in the combo text.
                    _rng.execCommand("fontName", False, cboFont.CBox.Text)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The bold command toggles bold in the document's selection, whatever the button's check
    ''' state.
    ''' </summary>
    Private Sub tsbBold_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbBold.Click
        Dim style As FontStyle
        Try
            If tsbBold.CheckState = CheckState.Checked Then
                style = FontStyle.Bold
            End If
            If tsbUnderline.CheckState = CheckState.Checked Then
                style = style + FontStyle.Underline
            End If
            If tsbItalic.CheckState = CheckState.Checked Then
                style = style + FontStyle.Italic
            End If
            ' A Nothing document throws here, and the exception is logged by the Catch.
            _sel = _htmlDocument.selection
            _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
            If _rng IsNot Nothing Then
                _rng.execCommand("bold", False, Nothing)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub tsbItalic_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbItalic.Click
        Dim style As FontStyle
        Try
            If tsbItalic.CheckState = CheckState.Checked Then
                style = FontStyle.Italic
            End If
            If tsbBold.CheckState = CheckState.Checked Then
                style = style + FontStyle.Bold
            End If
            If tsbUnderline.CheckState = CheckState.Checked Then
                style = style + FontStyle.Underline
            End If
            _sel = _htmlDocument.selection
            _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
            If _rng IsNot Nothing Then
                ' The Italic command toggles italic in the document's selection, whatever the
                ' button's check state.
                _rng.execCommand("Italic", False, Nothing)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub tsbUnderline_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbUnderline.Click
        Dim style As FontStyle
        Try
            If tsbUnderline.CheckState = CheckState.Checked Then
                style = FontStyle.Underline
            End If
            If tsbBold.CheckState = CheckState.Checked Then
                style = style + FontStyle.Bold
            End If
            If tsbItalic.CheckState = CheckState.Checked Then
                style = style + FontStyle.Italic
            End If
            _sel = _htmlDocument.selection
            _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
            If _rng IsNot Nothing Then
                ' The underline command toggles underline in the document's selection, whatever
                ' the button's check state.
                _rng.execCommand("underline", False, Nothing)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the owner reference, then closes and disposes; it is called only from the timer tick.
    ''' </summary>
    Private Sub Disposeform()
        _fnote = Nothing
        Me.Close()
        Me.Dispose(True)
    End Sub

    Private Sub tsbColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbColor.Click
        Try
            ' Keeps the bar open while the modal dialog has focus; it is set back to True on both
            ' outcomes unless an exception occurs first.
            _closeform = False
            Dim colorDlg As New ColorDialog()
            If colorDlg.ShowDialog() = DialogResult.OK Then
                Dim strColor As String = colorDlg.Color.Name
                Dim htmlColor As String = ColorTranslator.ToHtml(colorDlg.Color)
                _sel = _htmlDocument.selection
                _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
                If _rng IsNot Nothing Then
                    ' ToHtml turns an unnamed colour such as RGB 255,0,0 into "#FF0000".
                    _rng.execCommand("ForeColor", False, ColorTranslator.ToHtml(colorDlg.Color))
                End If
                _closeform = True
            Else
                _closeform = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' With a 10 ms interval, the close runs just after the Deactivate event has finished.
    ''' </summary>
    Public Sub StartTimer()
        If _closeTimer Is Nothing Then
            _closeTimer = New Timer()
            _closeTimer.Enabled = True
            _closeTimer.Interval = 10
            AddHandler _closeTimer.Tick, AddressOf TimerElapsed
        End If
    End Sub

    ''' <summary>
    ''' Disables and drops the timer so that it cannot tick again.
    ''' </summary>
    Public Sub EndTimer()
        If _closeTimer IsNot Nothing Then
            _closeTimer.Enabled = False
            _closeTimer = Nothing
        End If
    End Sub

    Private Sub TimerElapsed()
        EndTimer()
        Me.Disposeform()
    End Sub

    Private Sub frmFont_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Using pen As New Pen(ColorTranslator.FromHtml("#DEDBDE"))
            ' Width and height are reduced by one so that the right and bottom edges of the
            ' one-pixel border fall inside the client area.
            Dim rect As New Rectangle(ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1)
            e.Graphics.DrawRectangle(pen, rect)
        End Using
    End Sub
End Class
