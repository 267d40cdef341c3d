' Carries one logged message record as plain properties with no logic; the sender, recipient, date
' and both flags are nullable and may be unset.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel.DataAnnotations

Namespace BELREDOR.CALTANIA.Model
    Public Class om_message
        Public Property message_log_id As Long
        Public Property from_id As System.Nullable(Of Long)
        Public Property to_id As System.Nullable(Of Long)
        Public Property message_id As String
        Public Property message_date As System.Nullable(Of Date)
        Public Property message As String
        ''' <summary>
        ''' Nullable Booleans have three states, so Nothing means unset rather than False.
        ''' </summary>
        Public Property is_undelivered As System.Nullable(Of Boolean)
        Public Property is_file As System.Nullable(Of Boolean)
        Public Property file_status As String

    End Class
End Namespace
