' Belongs to the mail compose form: holds a recipient class and a menu item type that carries a
' value and an instant-send flag, and fixes layout once the form is shown. After showing, it
' toggles the header controls, updates To/Cc scrolling now and again later, and for a valid merge
' announcement grows the form to the body height.
Imports BELREDOR.User
Imports BELREDOR.Common
Imports BELREDOR.File
Imports OM.GroupName
Imports BELREDOR.OMDB.DAL
Imports OM.WindowService
Imports OM.ApplicationLibrary

Imports System.Text.RegularExpressions

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

    Private Enum AllUsersType
        AllUsers
        AllDepartments
    End Enum

#Region "Structs"
    Public Class MailUser
        Public Property name As String = ""
        Public Property userid As Integer = 0
        Public Property userskey As String = ""
        Public Property group As Boolean = False
        Public Property Rank As Long
    End Class

    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Public instantsend As String

        Public Sub New(value As String, text As String, instant As String, handler As EventHandler)
            ' Only the item matching the localized "Settings" text drops the value suffix; others
            ' read like "Name (value)".
            If text.Equals(ChangeLanguageForText("Settings")) Then
                Me.Text = text
            Else
                Me.Text = text + " (" + value + ")"
            End If
            Me.Visible = True
            ' Tag keeps the raw value, so click handlers need not parse Text.
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            Me.instantsend = instant
            AddHandler Click, handler
        End Sub
    End Class
#End Region

    Private Sub frmMailCompose_AfterShown() Handles Me.AfterShown
        Try
            ToggleHeaderControls()
            UpdateToCcAutoScroll()
            Try
                ' BeginInvoke runs a second scroll update after queued messages; IsDisposed covers
                ' the form closing first.
                BeginInvoke(New MethodInvoker(Sub()
                                                  Try
                                                      If Not IsDisposed Then
                                                          UpdateToCcAutoScroll()
                                                      End If
                                                  Catch
                                                  End Try
                                              End Sub))
            Catch
            End Try
            If IsValidMergeAnnouncement() Then
                SetBodyHeight()
                ' Height only grows to BodyHeight, never shrinks.
                If Height < BodyHeight Then
                    Height = BodyHeight
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
