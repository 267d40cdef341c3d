' Draws a selection underline beneath a header tab control and its count label, and shows a
' translated tooltip on hover. The Tag value ("O", "P" or "H") chooses whether IsOpenTabSelected,
' IsProgressTabSelected or IsPendingTabSelected decides the state. Both Paint handlers pass that
' flag to an overload that does the drawing, so the state is checked again on every repaint. A
' selected tab gets a 2-pixel blue line four pixels above the bottom. Otherwise a 3-pixel line in
' Template.LEFT_BG_COLOR is drawn on the bottom row. Exceptions in each handler go to LogData
' instead of being raised.
Imports BELREDOR.Common

Public Class HeaderImage
    ''' <summary>
    ''' Padding trims the selected line at each end. With Width 100 and Padding 5 on each side, the
    ''' line runs from x 3 to x 95.
    ''' </summary>
    Private Sub ImageTab_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs, ByVal isTabSelected As Boolean)
        Try
            Dim _label As HeaderImage = DirectCast(sender, HeaderImage)
            If isTabSelected Then
                Using _pen As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Color.FromArgb(26, 136, 206), 2.0!)
                    e.Graphics.DrawLine(_pen, 0 + _label.Padding.Left - 2, _label.Height - 4, (_label.Width - _label.Padding.Right), _label.Height - 4)
                End Using
            Else
                Using _pen As System.Drawing.Pen = New System.Drawing.Pen(Template.LEFT_BG_COLOR, 3.0!)
                    ' The unselected line spans the full width on the last pixel row.
                    e.Graphics.DrawLine(_pen, 0, _label.Height - 1, _label.Width, _label.Height - 1)
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HeaderImage_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Try
            ' Tag is compared as a string. Any other value, including Nothing, matches no case, so
            ' nothing is drawn.
            Select Case Me.Tag
                Case "O"
                    ImageTab_Paint(sender, e, IsOpenTabSelected())
                Case "P"
                    ImageTab_Paint(sender, e, IsProgressTabSelected())
                Case "H"
                    ImageTab_Paint(sender, e, IsPendingTabSelected())
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the same underline as ImageTab_Paint, but across the label's full width. The y
    ''' position comes from this control's Height, not the label's.
    ''' </summary>
    Private Sub lblCount_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs, ByVal isTabSelected As Boolean)
        Try
            Dim _label As Label = DirectCast(sender, Label)
            If isTabSelected Then
                Using _pen As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Color.FromArgb(26, 136, 206), 2.0!)
                    e.Graphics.DrawLine(_pen, 0, Me.Height - 4, _label.Width, Me.Height - 4)
                End Using
            Else
                Using _pen As System.Drawing.Pen = New System.Drawing.Pen(Template.LEFT_BG_COLOR, 3.0!)
                    e.Graphics.DrawLine(_pen, 0, Me.Height - 1, _label.Width, Me.Height - 1)
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCount_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblCount.Paint
        Try
            Select Case Me.Tag
                Case "O"
                    lblCount_Paint(sender, e, IsOpenTabSelected())
                Case "P"
                    lblCount_Paint(sender, e, IsProgressTabSelected())
                Case "H"
                    lblCount_Paint(sender, e, IsPendingTabSelected())
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HeaderImage_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseHover, lblImg.MouseHover, lblCount.MouseHover
        Try
            Dim tooltip As String = String.Empty
            Select Case Me.Tag
                Case "O"
                    tooltip = "Open"
                Case "H"
                    tooltip = "Pending"
                Case "P"
                    tooltip = "Progress"
            End Select
            ' An unrecognised Tag leaves the text empty, so no tooltip is set.
            If Not String.IsNullOrEmpty(tooltip) Then
                ' The English key is passed through ChangeLanguageForText and then attached to
                ' whichever control raised the hover.
                HeaderToolTip.SetToolTip(DirectCast(sender, Control), ChangeLanguageForText(tooltip))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
