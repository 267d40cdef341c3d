' Entity granting a user a role on an om_drive_files record via file_id, with an is_active flag
' and department. DriveFiles navigates to that file.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_drive_shared_users

        Public Property drive_user_id As Long
        Public Property file_id As Long
        Public Property user_id As Long
        Public Property role As String
        Public Property is_active As Boolean
        Public Property department As String

#Region "Application"

        Public Overridable Property DriveFiles As om_drive_files

#End Region

    End Class

End Namespace
