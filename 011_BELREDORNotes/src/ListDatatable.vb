' Converts a typed list into a DataTable named after the element type, with one column per public
' instance property and one row per item.
Imports System.Data
Imports System.Reflection

Module ListDatatable
    Public Function ToDataTable(Of TSource)(ByVal data As System.Collections.Generic.IList(Of TSource)) As DataTable
        Dim dt As New DataTable(GetType(TSource).Name)
        Dim props As PropertyInfo() = GetType(TSource).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
        For Each prop As PropertyInfo In props
            ' Nullable properties get their underlying type as the column type, since a DataColumn
            ' cannot take a Nullable type.
            dt.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next
        For Each item As TSource In data
            Dim values As Object() = New Object(props.Length - 1) {}
            For i As Integer = 0 To props.Length - 1
                values(i) = props(i).GetValue(item, Nothing)
            Next
            dt.Rows.Add(values)
        Next
        Return dt
    End Function

End Module
