''' <summary>
''' Undo and redo over a list of steps. Undo raises UndoHappened while CurrentItem is the step being
''' undone, then steps back; Redo steps forward, then raises RedoHappened with the step redone. The
''' first step is the starting state and is not undone.
''' </summary>
Public Class UndoRedoClass(Of T)
    Private ReadOnly items As New List(Of T)
    Private index As Integer = -1

    Public Event UndoHappened()
    Public Event RedoHappened()

    ''' <summary>Adds a step after the current one; the steps that were undone are dropped.</summary>
    Public Sub AddItem(ByVal item As T)
        items.RemoveRange(index + 1, items.Count - index - 1)
        items.Add(item)
        index = items.Count - 1
    End Sub

    Public ReadOnly Property CurrentItem As T
        Get
            Return items(index)
        End Get
    End Property

    Public Function CanUndo() As Boolean
        Return index > 0
    End Function

    Public Function CanRedo() As Boolean
        Return index < items.Count - 1
    End Function

    Public Sub Undo()
        If Not CanUndo() Then Return
        RaiseEvent UndoHappened()
        index -= 1
    End Sub

    Public Sub Redo()
        If Not CanRedo() Then Return
        index += 1
        RaiseEvent RedoHappened()
    End Sub
End Class
