' Written from its caller (DataGridViewPasswordTextBoxColumn): a text cell that shows its value masked.
Public Class DataGridViewPasswordTextBoxCell
    Inherits DataGridViewTextBoxCell

    Public Property PasswordChar As Char
    Public Property UseSystemPasswordChar As Boolean

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle,
                                                   valueTypeConverter As System.ComponentModel.TypeConverter,
                                                   formattedValueTypeConverter As System.ComponentModel.TypeConverter,
                                                   context As DataGridViewDataErrorContexts) As Object
        Dim s As String = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
        Dim c As Char = If(UseSystemPasswordChar, "●"c, PasswordChar)
        If c = Nothing Then Return s
        Return New String(c, s.Length)
    End Function

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim tb = TryCast(DataGridView.EditingControl, TextBox)
        If tb Is Nothing Then Return
        tb.UseSystemPasswordChar = UseSystemPasswordChar
        tb.PasswordChar = PasswordChar
        tb.Text = If(Value Is Nothing OrElse IsDBNull(Value), "", Value.ToString())
    End Sub

    Public Overrides Function Clone() As Object
        Dim c = DirectCast(MyBase.Clone(), DataGridViewPasswordTextBoxCell)
        c.PasswordChar = PasswordChar
        c.UseSystemPasswordChar = UseSystemPasswordChar
        Return c
    End Function
End Class
