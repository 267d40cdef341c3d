Imports BELREDOR.Common

Public Class frmFont 

    ''' <summary>
    ''' Keeps the owner form as a late-bound Object, so txtMail and the mail_font_bold,
    ''' mail_font_italic and mail_font_underline members used below are resolved only at run time,
    ''' and a missing member fails only when that line runs.
    ''' </summary>
    Sub New(ByVal frm As Object)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _fmail = frm

    End Sub

    Private _fmail As Object
    ''' <summary>
    ''' True only while Load copies the current font into the two combo boxes, so their change
    ''' handlers skip rebuilding the font.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' When True, losing focus starts the close timer. The color button clears it while its modal
    ''' dialog is open, because showing that dialog also deactivates this form.
    ''' </summary>
    Private _closeform As Boolean = True

    Private Sub frmFont_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Detaches the handlers that Load attached, so the combo boxes stop calling into this
        ' closed form.
        RemoveHandler cboFont.CBox.SelectedValueChanged, AddressOf cboFont_SelectedValueChanged
        RemoveHandler cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectedValueChanged
    End Sub

    Private Sub frmFont_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        AddHandler cboFont.CBox.SelectedValueChanged, AddressOf cboFont_SelectedValueChanged
        AddHandler cboFontSize.CBox.SelectedValueChanged, AddressOf cboFontSize_SelectedValueChanged

        For Each fam As FontFamily In FontFamily.Families
            cboFont.CBox.Items.Add(fam.Name)
        Next

        cboFontSize.CBox.Items.Add("8")
        cboFontSize.CBox.Items.Add("9")
        cboFontSize.CBox.Items.Add("10")
        cboFontSize.CBox.Items.Add("11")
        cboFontSize.CBox.Items.Add("12")
        cboFontSize.CBox.Items.Add("14")
        cboFontSize.CBox.Items.Add("16")
        cboFontSize.CBox.Items.Add("18")
        cboFontSize.CBox.Items.Add("20")
        cboFontSize.CBox.Items.Add("22")
        cboFontSize.CBox.Items.Add("24")
        cboFontSize.CBox.Items.Add("26")
        cboFontSize.CBox.Items.Add("28")
        cboFontSize.CBox.Items.Add("36")
        cboFontSize.CBox.Items.Add("48")
        cboFontSize.CBox.Items.Add("72")

        Me.Height = 26

        ' Must be set before the Text assignments below, because each assignment can raise
        ' SelectedValueChanged.
        _isLoading = True

        _txtbox = _fmail.txtMail

        ' The Single size is converted implicitly to text, for example 10.0 becomes "10", which
        ' matches a list entry.
        cboFontSize.CBox.Text = _txtbox.Font.Size

        If cboFontSize.CBox.Text = "" Then
            cboFontSize.CBox.Text = "10"
        End If

        cboFont.CBox.Text = _txtbox.Font.Name

        ' Only sets buttons to Checked. A flag that is False leaves its button in its designer
        ' state.
        If _fmail.mail_font_bold = True Then
            tsbBold.CheckState = CheckState.Checked
        End If
        If _fmail.mail_font_italic = True Then
            tsbItalic.CheckState = CheckState.Checked
        End If
        If _fmail.mail_font_underline = True Then
            tsbUnderline.CheckState = CheckState.Checked
        End If

        _isLoading = False

    End Sub

    ''' <summary>
    ''' Clicking outside the form starts the close timer, so the form closes itself when it loses
    ''' focus.
    ''' </summary>
    Private Sub frmFont_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        If _closeform = True Then
            StartTimer()
        End If
    End Sub

    Private Sub cboFontSize_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' _isLoading is True only while Load fills the boxes, so setting their Text there does not
            ' rebuild the editor font.
            If _isLoading = True Then Exit Sub
            ' Rebuilds the whole control font from both boxes and keeps the current style. Size
            ' text such as "abc" makes CSng throw, and the exception is only logged, so the font
            ' stays as it was.
            _txtbox.Font = New Font(cboFont.CBox.Text, CSng(cboFontSize.CBox.Text), _txtbox.Font.Style)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub cboFont_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If _isLoading = True Then Exit Sub
            _txtbox.Font = New Font(cboFont.CBox.Text, CSng(cboFontSize.CBox.Text), _txtbox.Font.Style)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub tsbBold_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbBold.Click
        Try
            ' Starts as FontStyle.Regular (0). Each flag is a separate bit, so += acts as Or. For
            ' example, Bold (1) plus Italic (2) gives 3.
            Dim fStyle As Drawing.FontStyle

            ' Only the clicked button's flag is written back to the owner. The other two styles
            ' are read from their buttons.
            If tsbBold.CheckState = CheckState.Checked Then
                fStyle = FontStyle.Bold
                _fmail.mail_font_bold = True
            Else
                _fmail.mail_font_bold = False
            End If

            If tsbUnderline.CheckState = CheckState.Checked Then
                fStyle += FontStyle.Underline
            End If

            If tsbItalic.CheckState = CheckState.Checked Then
                fStyle += FontStyle.Italic
            End If

            ' This Font constructor keeps the family and size of the existing font and applies
            ' only the new style, to the whole control.
            _txtbox.Font = New Font(_txtbox.Font, fStyle)

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as tsbBold_Click, with italic as the flag stored on the owner.
    ''' </summary>
    Private Sub tsbItalic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbItalic.Click
        Try
            Dim fStyle As Drawing.FontStyle

            If tsbItalic.CheckState = CheckState.Checked Then
                fStyle = FontStyle.Italic
                _fmail.mail_font_italic = True
            Else
                _fmail.mail_font_italic = False
            End If

            If tsbBold.CheckState = CheckState.Checked Then
                fStyle += FontStyle.Bold
            End If

            If tsbUnderline.CheckState = CheckState.Checked Then
                fStyle += FontStyle.Underline
            End If

            _txtbox.Font = New Font(_txtbox.Font, fStyle)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as tsbBold_Click, with underline as the flag stored on the owner.
    ''' </summary>
    Private Sub tsbUnderline_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbUnderline.Click
        Try
            Dim fStyle As Drawing.FontStyle

            If tsbUnderline.CheckState = CheckState.Checked Then
                fStyle = FontStyle.Underline
                _fmail.mail_font_underline = True
            Else
                _fmail.mail_font_underline = False
            End If

            If tsbBold.CheckState = CheckState.Checked Then
                fStyle += FontStyle.Bold
            End If

            If tsbItalic.CheckState = CheckState.Checked Then
                fStyle += FontStyle.Italic
            End If

            _txtbox.Font = New Font(_txtbox.Font, fStyle)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the owner reference, then closes the form, which runs FormClosed and its handler
    ''' removal, and then disposes it.
    ''' </summary>
    Private Sub Disposeform()
        _fmail = Nothing
        Me.Close()
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Assigned in Load from the owner's txtMail. Every font, style and color change in this form
    ''' targets this control.
    ''' </summary>
    Private _txtbox As TextBox

    Private Sub tsbColor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbColor.Click
        Dim txt As String
        Dim col As String

        Try
            _closeform = False

            Dim colorDialog1 As New ColorDialog()
            colorDialog1.Color = _txtbox.ForeColor

            If (colorDialog1.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                txt = colorDialog1.Color.Name
                ' Passes the chosen color through its HTML text form before assigning it as the
                ' foreground color of the whole control.
                col = Drawing.ColorTranslator.ToHtml(colorDialog1.Color)
                _txtbox.SelectAll()
                _txtbox.ForeColor = Drawing.ColorTranslator.FromHtml(col)
                _closeform = True
            Else
                _closeform = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Nothing while no close is pending. StartTimer fills it and EndTimer clears it.
    ''' </summary>
    Private _closeTimer As Timer

    ''' <summary>
    ''' Creates the timer only if none exists, so repeated Deactivate events schedule just one
    ''' close. A Windows Forms timer ticks on the UI thread, so the close runs after the Deactivate
    ''' handler has returned.
    ''' </summary>
    Sub StartTimer()
        If _closeTimer Is Nothing Then
            _closeTimer = New Timer
            _closeTimer.Enabled = True
            _closeTimer.Interval = 10
            AddHandler _closeTimer.Tick, AddressOf TimerElapsed
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer and drops the reference, so each scheduled close ticks only once.
    ''' </summary>
    Sub EndTimer()
        If _closeTimer IsNot Nothing Then
            _closeTimer.Enabled = False
            _closeTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Tick handler: it stops the timer before disposing the form, so no further tick reaches a
    ''' disposed form.
    ''' </summary>
    Private Sub TimerElapsed()
        Me.EndTimer()
        Me.Disposeform()
    End Sub

    Private Sub frmFont_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Using p As New Pen(ColorTranslator.FromHtml("#DEDBDE"))
            ' Shrinks the width and height by one because DrawRectangle draws the right and bottom
            ' edges one pixel outside the given size. The border would otherwise fall outside the
            ' client area.
            Dim r As New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)
            e.Graphics.DrawRectangle(p, r)
        End Using
    End Sub

End Class
