' Shows a tab-like title whose look follows IsSelected. Setting the property stores the value and
' then recolours the container background and the title text. Hovering shows the selected text
' colour for a while, and leaving restores the colour that matches the current state.
Imports BELREDOR.Common

Public Class TabLabel
    Private _isSelected As Boolean
    <System.ComponentModel.Category("Appearance")> _
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            ' The field must be assigned before the colour helpers run, because both of them read
            ' IsSelected.
            _isSelected = value
            SetBGColor()
            SetLableForeColor()
        End Set
    End Property

    Private Sub SetBGColor()
        If IsSelected Then
            pnlContainer.BackColor = System.Drawing.ColorTranslator.FromHtml("#318CE7")
        Else
            pnlContainer.BackColor = System.Drawing.Color.White
        End If
    End Sub

    Private Sub SetLableForeColor()
        If IsSelected Then
            lblTitle.ForeColor = GetSelectedColor()
        Else
            lblTitle.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    Private Function GetSelectedColor() As System.Drawing.Color
        Return System.Drawing.ColorTranslator.FromHtml("#0332CC")
    End Function

    Private Sub lblTitle_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblTitle.MouseHover
        lblTitle.ForeColor = GetSelectedColor()
    End Sub

    ''' <summary>
    ''' Calling SetLableForeColor again undoes the hover colour only when the tab is unselected,
    ''' since a selected title already uses that colour.
    ''' </summary>
    Private Sub lblTitle_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblTitle.MouseLeave
        SetLableForeColor()
    End Sub

End Class
