' Describes a user record as a property bag whose photos hang off UserPhoto, while om_user_photo
' points back through User; neither side updates the other.
Namespace OMDB.Model
Public Class om_user_master
    Public Property user_id As Long
    Public Property server_user_id As Long
    Public Property user_key As String
    Public Property updated_date As Nullable(Of Date)
    Public Property display_name As String
    Public Property gender As String
    Public Property group_name As String
    Public Property new_group_name As String
    Public Property phone As String
    Public Property chatformat As String
    Public Property email As String
    Public Property personal_message As String
    Public Property status As String
    ''' <summary>
    ''' Nullable, so Nothing is distinct from False and readers must handle the unset case.
    ''' </summary>
    Public Property is_active As Nullable(Of Boolean)
    Public Property api_personal_message As String
    Public Property rank As Nullable(Of Long)
    Public Property draft_message As String
    Public Property is_hidden As Nullable(Of Boolean)

    ''' <summary>
    ''' Not initialized here, so it stays Nothing until something assigns it.
    ''' </summary>
    Public Overridable Property UserPhoto As ICollection(Of om_user_photo)

    Public Property pin_message As String
End Class
End Namespace
