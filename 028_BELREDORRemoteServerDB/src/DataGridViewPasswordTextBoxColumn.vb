Imports System.ComponentModel.Design

''' <summary>
''' A column whose cells are DataGridViewPasswordTextBoxCell; each of its two settings is pushed to
''' the cell template, for rows added later, and to every existing cell in the column.
''' </summary>
Public Class DataGridViewPasswordTextBoxColumn
    Inherits DataGridViewColumn
    Private _passwordChar As Char
    Private _useSystemPasswordChar As Boolean

    ''' <summary>
    ''' Category groups the property under "Password" in a property grid.
    ''' </summary>
    <System.ComponentModel.Category("Password")>
    Public Property PasswordChar() As Char
        Get
            Return _passwordChar
        End Get
        Set(ByVal value As Char)
            ' Skipping unchanged values avoids walking every row and repainting the grid.
            If _passwordChar <> value Then
                _passwordChar = value
                Dim c As DataGridViewPasswordTextBoxCell = TryCast(Me.CellTemplate, DataGridViewPasswordTextBoxCell)
                If c IsNot Nothing Then
                    c.PasswordChar = value
                End If
                ' A column not yet added to a grid updates only its template.
                If Me.DataGridView IsNot Nothing Then
                    For Each row As DataGridViewRow In Me.DataGridView.Rows
                        ' Cells of another type in this column are left unchanged.
                        c = TryCast(row.Cells(Me.Index), DataGridViewPasswordTextBoxCell)
                        If c IsNot Nothing Then
                            c.PasswordChar = value
                        End If
                    Next
                    ' Repaint so the cells show the new masking at once.
                    Me.DataGridView.Refresh()

                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Password")>
    Public Property UseSystemPasswordChar() As Boolean
        Get
            Return _useSystemPasswordChar
        End Get
        Set(ByVal value As Boolean)
            ' Same propagation as PasswordChar: template first, then every row, then a repaint.
            If _useSystemPasswordChar <> value Then
                _useSystemPasswordChar = value
                Dim c As DataGridViewPasswordTextBoxCell = TryCast(Me.CellTemplate, DataGridViewPasswordTextBoxCell)
                If c IsNot Nothing Then
                    c.UseSystemPasswordChar = value
                End If
                If Me.DataGridView IsNot Nothing Then
                    For Each row As DataGridViewRow In Me.DataGridView.Rows
                        c = TryCast(row.Cells(Me.Index), DataGridViewPasswordTextBoxCell)
                        If c IsNot Nothing Then
                            c.UseSystemPasswordChar = value
                        End If
                    Next
                    Me.DataGridView.Refresh()

                End If
            End If
        End Set
    End Property
    Public Sub New()
        MyBase.New(New DataGridViewPasswordTextBoxCell())
    End Sub

    ''' <summary>
    ''' DirectCast relies on the base Clone creating an instance of this type; the private settings
    ''' are copied through the properties, which also update the clone's template.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim col As DataGridViewPasswordTextBoxColumn = DirectCast(MyBase.Clone(), DataGridViewPasswordTextBoxColumn)
        col.PasswordChar = Me._passwordChar
        col.UseSystemPasswordChar = Me._useSystemPasswordChar
        Return col
    End Function

End Class
