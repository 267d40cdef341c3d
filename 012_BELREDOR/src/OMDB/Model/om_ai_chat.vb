' Plain data class with an empty constructor and auto-implemented properties that, unlike the om_
' classes in Model.vb, carry no Bindable attribute; its nullable settings stay Nothing until
' assigned, while both DateTime values default to DateTime.MinValue.
Namespace OMDB.Model

Public Class om_ai_chat

    Public Sub New()
    End Sub

    Public Property aichat_id() As Long

    Public Property aichat_name() As String

    Public Property server_url() As String

    Public Property api_key() As String

    Public Property model_name() As String

    Public Property system_prompt() As String

    Public Property max_history_messages() As Integer?

    Public Property temperature() As Double?

    Public Property max_tokens() As Integer?

    Public Property provider_name() As String

    Public Property is_active() As Boolean?

    Public Property created_date() As DateTime

    Public Property modified_date() As DateTime

End Class

End Namespace
