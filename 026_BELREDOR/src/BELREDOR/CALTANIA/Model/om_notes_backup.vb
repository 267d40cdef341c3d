Namespace BELREDOR.CALTANIA.Model

    ''' <summary>
    ''' Holds a title, description and msg_format tied to a note through note_id, with
    ''' note_backup_id as its own identifier.
    ''' </summary>
    Public Class om_notes_backup

        Public Property note_backup_id As Long
        Public Property note_id As Long
        Public Property title As String
        Public Property description As String
        Public Property msg_format As String
        Public Property created_date As DateTime
        ''' <summary>
        ''' last_modified_by and backup_interval may be Nothing, unlike created_date, which defaults
        ''' to DateTime.MinValue.
        ''' </summary>
        Public Property last_modified_by As System.Nullable(Of Long)
        Public Property backup_interval As System.Nullable(Of Integer)

#Region "Apllication"
        ''' <summary>
        ''' Being Overridable, a derived type may replace this property, and nothing in this class
        ''' keeps it consistent with note_id.
        ''' </summary>
        Public Overridable Property Notes As BELREDOR.CALTANIA.Model.om_notes
#End Region

    End Class

End Namespace
