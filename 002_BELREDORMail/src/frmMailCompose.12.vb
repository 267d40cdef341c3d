' Adds compose-form behaviour: a close-tab check that refuses closing while a sender has unsent
' text, and an after-shown handler that refreshes header controls and To/Cc scrolling and can
' enlarge the form for merged announcements. It also holds small helper types for recipients and
' dynamic menu items. The announcement checks read the form's Text and Tag. SetBodyHeight sets
' BodyHeight, which the after-shown handler compares with Height.
Imports OM.Packet.AppCommand
Imports BELREDOR.Common.Func
Imports BELREDOR.User
Imports NHunspellExtender
Imports System.Windows
Imports BELREDOR.OMDB
Imports System.Text.RegularExpressions
Imports OM.Packet
Imports System.Drawing
Imports System.Reflection
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports System.Linq


Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

    Private Enum AllUsersType
        AllUsers
        AllDepartments
    End Enum

    ''' <summary>
    ''' With ShowAlert set, a Yes/No prompt decides whether to close; without it, closing is refused
    ''' outright while a message is pending. IsValid is only ever set to False here.
    ''' </summary>
    Private Sub frmMailCompose_CloseTabValidator(ByVal args As Plugin.ValidateEventArgs) Handles Me.CloseTabValidator

        Try
            ' Text that is only whitespace counts as empty, so it never blocks closing.
            If _isSender AndAlso Not String.IsNullOrEmpty(txtMail.Text.Trim) Then
                If args.ShowAlert Then
                    If MessageBox.Show(ModCommon.ChangeLanguageForText("There is an unsent message. Discard it?"), _
                        Common.Modcommon.PRODUCT_NAME, _
                        MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then

                        args.IsValid = False
                    End If
                Else
                    args.IsValid = False
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Class MailUser
        Public Property name As String = ""
        Public Property userid As Integer = 0
        Public Property userskey As String = ""
        Public Property group As Boolean = False

        Public Property Rank As Long
    End Class

    Private Function IsNewAnnouncement() As Boolean
        ' Compares the caption with the untranslated literal, so the wording and case must match
        ' exactly.
        Return Me.Text.Equals("New Announcement")
    End Function

    Private Function IsAnnouncement() As Boolean
        Return Me.Tag.Equals("A")
    End Function

    Private Sub SetBodyHeight()
        Dim bodyH As Integer
        Dim headersH As Integer
        Try
            If pnlccenter.Controls.Contains(pnlHeader) Then
                headersH = pnlHeader.Height
            End If
            ' bodyH is still 0 here, so the result is pnlTop height plus 60 plus the header height
            ' when pnlHeader sits in pnlccenter, e.g. 40 + 60 + 100 = 200.
            Me.BodyHeight = bodyH + pnlTop.Height + 60 + headersH
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsValidMergeAnnouncement() As Boolean
        Return IsAnnouncement() AndAlso Not IsNewAnnouncement() AndAlso Me._host.GetGroupAnnouncement AndAlso Me._host.GetDefaultView
    End Function

    Private Sub frmMailCompose_AfterShown() Handles Me.AfterShown
        Try
            ToggleHeaderControls()
            UpdateToCcAutoScroll()
            ' The scroll update is queued again with BeginInvoke so it runs after pending layout
            ' messages. The IsDisposed check covers the form closing before the queued call runs.
            Try
                BeginInvoke(CType(Sub()
                                      Try
                                          If Not IsDisposed Then
                                              UpdateToCcAutoScroll()
                                          End If
                                      Catch
                                      End Try
                                  End Sub, MethodInvoker))
            Catch ex As Exception
            End Try
            If IsValidMergeAnnouncement() Then
                SetBodyHeight()

                ' The form only grows to fit BodyHeight and is never shrunk.
                If Me.Height < Me.BodyHeight Then
                    Me.Height = Me.BodyHeight
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Menu item whose Tag carries the value and whose caption shows that value in parentheses,
    ''' except for the translated "Settings" entry.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits System.Windows.Forms.ToolStripMenuItem
        Public instantsend As String
        Public Sub New(ByVal value As String, ByVal text As String, ByVal instant As String, ByVal handler As EventHandler)
            If text.Equals(ModCommon.ChangeLanguageForText("Settings")) Then
                Me.Text = text
            Else
                Me.Text = text & " (" & value & ")"
            End If
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            ' Keeps the instant argument unchanged, and the given handler is attached to Click.
            instantsend = instant
            AddHandler Me.Click, handler
        End Sub
    End Class

End Class
