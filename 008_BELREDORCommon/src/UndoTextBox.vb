Imports System.Windows.Forms

Public Class UndoTextBox
   Inherits TextBox

   Private ignoreChange As Boolean = False
   ''' <summary>
   ''' Holds each recorded text state, newest last.
   ''' </summary>
   Private storage As List(Of String) = Nothing

   Protected Overrides Sub OnCreateControl()
      MyBase.OnCreateControl()

      If storage Is Nothing Then
         storage = New List(Of String)
      End If
   End Sub

   Protected Overrides Sub OnTextChanged(e As EventArgs)

      MyBase.OnTextChanged(e)

      Try
         If ignoreChange = False Then
            ' Changes raised before the control is created find storage still Nothing; the
            ' resulting error is logged.
            storage.Add(Text)
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try

   End Sub

   Public Sub ClearUndo()
      Try
         storage.Clear()
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Removes the last entry and restores the one before it; e.g. [a, ab, abc] becomes [a, ab] with
   ''' text ab. With one entry or none, the text and history are cleared.
   ''' </summary>
   Public Sub Undo()
      Try
         If storage.Count > 1 Then
            ' ignoreChange stops the restored text being recorded as a new entry.
            ignoreChange = True
            storage.RemoveAt(storage.Count - 1)
            Text = storage(storage.Count - 1)
            Me.SelectionStart = Text.Length
            ignoreChange = False
         Else
            ignoreChange = True
            Text = ""
            'this clear is needed in case text box is already 
            'empty but characters were typed into it and not deleted
            storage.Clear()
            ignoreChange = False
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub
End Class
