' Stand-in for the LINQtoCSV library (not served on NuGet). Written from its callers: the
' CsvColumn(FieldIndex, CanBeNull) attributes on the chat-log row classes and CsvLog, which writes
' rows without a header through CsvContext.Write with a CsvFileDescription.
Imports System.Globalization
Imports System.Reflection

Namespace LINQtoCSV

    ''' <summary>Marks a field or property as a CSV column at FieldIndex (columns are written in that order).</summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class CsvColumnAttribute
        Inherits Attribute
        Public Property Name As String
        Public Property FieldIndex As Integer = Integer.MaxValue
        Public Property CanBeNull As Boolean = True
    End Class

    Public Class CsvFileDescription
        Public Property SeparatorChar As Char = ","c
        Public Property QuoteAllFields As Boolean
        Public Property FirstLineHasColumnNames As Boolean = True
        Public Property EnforceCsvColumnAttribute As Boolean
        Public Property FileCultureName As String = CultureInfo.CurrentCulture.Name
    End Class

    Public Class CsvContext

        ''' <summary>
        ''' Writes one line per value: the CsvColumn members (or, unless EnforceCsvColumnAttribute,
        ''' every public field and property) in FieldIndex order, quoted where a value holds the
        ''' separator, a quote or a line break, or always with QuoteAllFields.
        ''' </summary>
        Public Sub Write(Of T)(values As IEnumerable(Of T), stream As IO.TextWriter, fileDescription As CsvFileDescription)
            Dim culture = CultureInfo.GetCultureInfo(fileDescription.FileCultureName)
            Dim columns = (From m In GetType(T).GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                           Where TypeOf m Is FieldInfo OrElse TypeOf m Is PropertyInfo
                           Let a = m.GetCustomAttribute(Of CsvColumnAttribute)()
                           Where a IsNot Nothing OrElse Not fileDescription.EnforceCsvColumnAttribute
                           Order By If(a Is Nothing, Integer.MaxValue, a.FieldIndex)
                           Select Member = m, Name = If(a Is Nothing OrElse a.Name Is Nothing, m.Name, a.Name)).ToList()
            If fileDescription.FirstLineHasColumnNames Then
                stream.WriteLine(String.Join(fileDescription.SeparatorChar, columns.Select(Function(c) Quote(c.Name, fileDescription))))
            End If
            For Each value In values
                Dim fields = columns.Select(Function(c)
                                                Dim v = If(TypeOf c.Member Is FieldInfo, DirectCast(c.Member, FieldInfo).GetValue(value), DirectCast(c.Member, PropertyInfo).GetValue(value))
                                                Return Quote(If(v Is Nothing, String.Empty, Convert.ToString(v, culture)), fileDescription)
                                            End Function)
                stream.WriteLine(String.Join(fileDescription.SeparatorChar, fields))
            Next
        End Sub

        Private Shared Function Quote(text As String, fileDescription As CsvFileDescription) As String
            If fileDescription.QuoteAllFields OrElse text.IndexOfAny({fileDescription.SeparatorChar, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                Return """" & text.Replace("""", """""") & """"
            End If
            Return text
        End Function
    End Class
End Namespace
