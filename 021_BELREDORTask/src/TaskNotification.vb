' A small notification window that reports how many tasks await completion. The constructor places
' the window using coordinates read from the registry and writes the count text. Load then sets
' the localized title and caption. Clicking View asks the plugin host to switch to the task list
' tab and closes the window; Escape also closes it. When the user finishes moving or resizing the
' form, its right and bottom edges are written back to the same registry values that SetPosition
' reads.
Imports BELREDOR.Common
Imports BELREDOR.Plugin

Public Class TaskNotification

    Sub New(overdueCount As Long)

        InitializeComponent()
        DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        ShowInTaskbar = True
        SetPosition(True)
        SetCountMessage(overdueCount)

    End Sub

    Private Sub TaskNotification_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            HideMinMaxButton()
            KeyPreview = True
            lblTitle.Text = String.Format("{0} {1}", PRODUCT_NAME, ChangeLanguageForText("Task"))
            Text = String.Format("{0} - {1}", ChangeLanguageForText("Task"), PRODUCT_NAME)
            ChangeLanguage()

        Catch exp As Exception
            Func.LogData(exp)
        End Try

    End Sub

    Private Sub ChangeLanguage()

        Try
            ' With no languages loaded, the link keeps its designer text.
            If PLUGIN_HOST.LanguageCount() = 0 Then Exit Sub
            lnkView.Text = ChangeLanguageForText("View")
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub SetPosition(Optional ByVal resetShowInTaskbar As Boolean = True)

        Try

            Dim nX As Integer = RegistryHelper.GetTaskNotificationLocationX()
            Dim nY As Integer = RegistryHelper.GetTaskNotificationLocationY()
            SetWindowPosition(nX, nY)

        Catch exp As Exception
            Func.LogData(exp)
        End Try

    End Sub

    Private Sub SetCountMessage(overdueCount As Long)

        Try
            ' The plural text is used only when the count is above one. For example, 3 gives "3
            ' tasks awaiting completion", while 1 and 0 both take the singular form.
            lblMessage.Text = String.Format("{0} {1}", overdueCount, IIf(overdueCount > 1, ChangeLanguageForText("tasks awaiting completion"), ChangeLanguageForText("task awaiting completion")))
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Sub CloseMe()
        Close()
        ' The form is disposed as well as closed, so it cannot be shown again and a new instance
        ' is needed.
        Dispose()
    End Sub

    Private Sub lnkView_LinkClicked(sender As Object, e As Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkView.LinkClicked

        Try
            PLUGIN_HOST.ChangeTaskListTab()
            CloseMe()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub lblCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            CloseMe()

        Catch exp As Exception
            Func.LogData(exp)
        End Try

    End Sub

    Private Sub TaskNotification_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        Try

            ' The stored values are the right edge (Left + Width) and the bottom edge (Top +
            ' Height), not the top-left corner. For example, Left 100 and Width 300 store 400.
            RegistryHelper.SetTaskNotificationLocationX(Left + Width)
            RegistryHelper.SetTaskNotificationLocationY(Top + Height)

        Catch exp As Exception
            Func.LogData(exp)
        End Try

    End Sub

    Private Sub TaskNotification_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Try

            Select Case e.KeyCode

                Case Keys.Escape
                    CloseMe()
                    e.Handled = False

            End Select

        Catch exp As Exception
            Func.LogData(exp)
        End Try

    End Sub

End Class
