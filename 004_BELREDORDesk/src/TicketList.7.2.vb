' Orders ticket grid rows newest-first and handles two form-level events of the ticket list. The
' nested comparer reads each row's first cell as a desk ticket cell and compares by its updated
' date. The search-box handler tears down the embedded search form when it closes, and the
' preview-key handler maps Ctrl shortcuts onto plugin-host commands. Exceptions on each path are
' logged, not raised.
Imports BELREDOR
Imports BELREDOR.Common
Imports BELREDOR.Desk.Common


Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

#Region "Class Objects :"

    ''' <summary>
    ''' Row comparer for grid sorting; the order comes only from the first cell's TicketUpdatedDate.
    ''' </summary>
    Class CDataGridViewComparer
        Implements IComparer
        Private m_Col As Integer
        Private filter As Boolean = False
        Public Sub New()
        End Sub
        Public Sub New(ByVal column As Integer, ByVal filtter As Boolean)
            m_Col = column
            filter = filtter
        End Sub
        ' Implements the manual sorting of items by column.
        Public Function Compare(ByVal x As Object, ByVal y As Object) _
           As Integer Implements IComparer.Compare


            Dim objx, objy As DataGridViewRow
            objx = DirectCast(x, DataGridViewRow)
            objy = DirectCast(y, DataGridViewRow)

            Dim tCodeX As String = CStr(objx.Cells(0).Tag)
            Dim tCodeY As String = CStr(objy.Cells(0).Tag)

            ' If either first cell is not a DeskTextAndImageCell, the cast throws; the exception
            ' is logged and the function falls through to return 0, so those rows compare as
            ' equal.
            Try
                Dim txt As DeskTextAndImageCell = CType(objx.Cells(0), DeskTextAndImageCell)
                Dim d1 As DateTime = CType(objx.Cells(0), DeskTextAndImageCell).TicketUpdatedDate
                Dim d2 As DateTime = CType(objy.Cells(0), DeskTextAndImageCell).TicketUpdatedDate

                ' The result is inverted so later dates sort first: with d1 on 1 Jan and d2 on 2
                ' Jan, comp is negative and 1 is returned, placing x after y.
                Dim comp As Integer = DateTime.Compare(d1, d2)
                If comp < 0 Then
                    Return 1
                ElseIf comp = 0 Then
                    Return 0
                Else
                    Return (-1)
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Function

    End Class

#End Region

#Region " Ticket Search Box "

    Private Sub OnTicketSearchClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        Try
            ' The handler is detached before the reference is dropped, so the closed search form
            ' no longer points back to this list.
            RemoveHandler _tSearch.FormClosed, AddressOf OnTicketSearchClosed
            pnlTicketSearchBox.Controls.Remove(_tSearch)
            ' Clearing the field and hiding the panel return the list to its no-search state.
            _tSearch = Nothing
            pnlTicketSearchBox.Visible = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Application Hot Key"
    Private Sub TicketList_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        Try
            ' Ctrl without Alt is required, so Ctrl+Alt (AltGr) combinations pass through;
            ' unlisted keys are ignored.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        PLUGIN_HOST.ShowUserList()
                        ' Each handled shortcut is marked as an input key once the host has acted
                        ' on it.
                        e.IsInputKey = True
                    Case Keys.I
                        PLUGIN_HOST.ShowPluginInformation()
                        e.IsInputKey = True
                    Case Keys.S
                        PLUGIN_HOST.ShowSettings()
                        e.IsInputKey = True
                    Case Keys.P  'Report Panel :
                        PLUGIN_HOST.ChangeReportListTab()
                        e.IsInputKey = True
                    Case Keys.M
                        PLUGIN_HOST.ChangeMailListTab()
                        e.IsInputKey = True
                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()
                        e.IsInputKey = True
                    Case Keys.D
                        PLUGIN_HOST.ChangeDeskListTab()
                        e.IsInputKey = True
                    Case Keys.E
                        PLUGIN_HOST.ChangeDriveListTab()
                        e.IsInputKey = True
                    Case Keys.W
                        PLUGIN_HOST.ChangeWallListTab()
                        e.IsInputKey = True
                    Case Keys.T
                        PLUGIN_HOST.ChangeTaskListTab()
                        e.IsInputKey = True
                    Case Keys.N
                        PLUGIN_HOST.ChangeNotesListTab()
                        e.IsInputKey = True
                End Select
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
#End Region

End Class
