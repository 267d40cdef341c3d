' Appends revision notes to RevisionNotes.xml in the given folder. If the file exists, it reads
' the whole file with XmlSerializer; it then adds the new note and writes the entire list back.
' RevisionNotesDetail maps to a RevisionNotes root holding one RevisionNote element per entry.
' Each entry carries Filename, ModifiedBy and ModifiedDate elements. Any error is logged through
' Func.AppendFile and swallowed, so the note is then not saved.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports BELREDOR.ValvaTec

Public Class ShareNotesLog
    Private Shared _fileName As String = "RevisionNotes.xml"

    Public Shared Sub SaveRevisionLog(ByVal logPath As String, ByVal rNotes As RevisionNote)
        Try
            Dim rLogFname As String = Path.Combine(logPath, _fileName)
            Dim xomlRevisionNotes As New RevisionNotesDetail()
            ' The same serializer, built from the root type, is used for both reading and writing.
            Dim x As New XmlSerializer(xomlRevisionNotes.[GetType]())

            If File.Exists(rLogFname) Then
                Using stream As Stream = File.OpenRead(rLogFname)
                    xomlRevisionNotes = CType(x.Deserialize(stream), RevisionNotesDetail)
                End Using
            Else
                ' With no existing file, the list starts empty, so the first note creates the
                ' file.
                xomlRevisionNotes.RevisionNotes = New List(Of RevisionNote)()
            End If

            xomlRevisionNotes.RevisionNotes.Add(rNotes)

            Using stream As Stream = File.OpenWrite(rLogFname)
                x.Serialize(stream, xomlRevisionNotes)
            End Using
        Catch ex As Exception
            Func.AppendFile("SaveRevisionLog", ex)
        End Try
    End Sub
End Class

<XmlRoot("RevisionNotes")> _
Public Class RevisionNotesDetail
    ''' <summary>
    ''' Marking the list with XmlElement writes each item directly under the root element, without a
    ''' wrapping element.
    ''' </summary>
    <XmlElement(ElementName:="RevisionNote")> _
    Public RevisionNotes As List(Of RevisionNote)
End Class

Public Class RevisionNote
    <XmlElement> _
    Public Property Filename() As String
        Get
            Return Me._Filename
        End Get

        Set
            Me._Filename = value
        End Set
    End Property
    Private _Filename As String
    <XmlElement> _
    Public Property ModifiedBy() As String
        Get
            Return Me._ModifiedBy
        End Get

        Set
            Me._ModifiedBy = value
        End Set
    End Property
    Private _ModifiedBy As String
    <XmlElement> _
    Public Property ModifiedDate() As String
        Get
            Return Me._ModifiedDate
        End Get

        Set
            Me._ModifiedDate = value
        End Set
    End Property
    Private _ModifiedDate As String
End Class
