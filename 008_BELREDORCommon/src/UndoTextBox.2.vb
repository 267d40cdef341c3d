''' <summary>
''' This class define a undo textbox, by add a undo history
''' </summary>
Public Class UndoTextBox
    Inherits System.Windows.Forms.TextBox

    Private ignoreChange As Boolean = False
    Private storage As List(Of String) = Nothing

    ''' <summary>
    ''' To record the history
    ''' </summary>
    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' The history exists only after the control is created. Before that, text changes,
        ' ClearUndo and Undo fail on Nothing and are only logged.
        If storage Is Nothing Then storage = New List(Of String)
    End Sub

    ''' <summary>
    ''' To add the latest change
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)
        Try
            ' Every change stores a full snapshot of the text, so the last entry matches the
            ' current text.
            If (Not ignoreChange) Then storage.Add(Me.Text)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear all the change
    ''' </summary>
    Public Sub ClearUndo()
        Try
            storage.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Undo the latest change
    ''' </summary>
    Public Sub Undo()
        Try
            If (storage.Count > 1) Then
                ' ignoreChange stops the Text assignment below from being recorded as a new
                ' change.
                ignoreChange = True
                Me.Text = storage(storage.Count - 2)
                storage.RemoveAt(storage.Count - 1)
                Me.SelectionStart = Me.Text.Length
                ignoreChange = False
            Else
                ' With one snapshot or none, undo empties the box and the history.
                ignoreChange = True
                Me.Text = ""
                storage.Clear()
                ignoreChange = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
