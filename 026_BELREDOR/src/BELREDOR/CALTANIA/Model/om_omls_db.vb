' Declares plain data classes that hold state only, with no methods or validation. Records point
' to each other through id properties such as company_id and user_id, and some classes also carry
' Overridable properties holding the related objects. om_company_user pairs a company with a user,
' so a company reaches its users through CompanyUser and then each entry's User.
Option Strict On

Imports System
Imports System.Collections.Generic

Namespace BELREDOR.CALTANIA.Model

    Public Class om_settings

        Public Property setting_id() As Long
        Public Property company_id() As Long
        Public Property type() As String
        Public Property value() As String
        Public Property big_type() As String
        Public Property big_value() As String

    End Class

    Public Class om_drive_files

        Public Property file_id() As Long
        Public Property user_id() As Long
        Public Property room_key() As String
        Public Property file_key() As String
        Public Property file_name() As String
        Public Property file_path() As String
        Public Property sub_folder() As String
        Public Property folder_level() As Long
        Public Property modified_by() As Long
        Public Property modified_date() As DateTime
        Public Property versions() As String
        Public Property created_by() As Long
        ''' <summary>
        ''' Nullable, so the sharing flag can be absent as well as True or False, and readers must
        ''' check HasValue before using Value.
        ''' </summary>
        Public Property is_shared_all() As Nullable(Of Boolean)
        Public Property file_size() As Nullable(Of Long)
        Public Property version_key() As String

        ''' <summary>
        ''' Holds the om_drive_shared_users entries for this file and stays Nothing until something
        ''' assigns it, because no constructor creates the collection.
        ''' </summary>
        Public Overridable Property DriveSharedUsers As ICollection(Of om_drive_shared_users)

    End Class

    Public Class om_user_status

        Public Property user_status_id() As Long
        Public Property user_id() As Long
        Public Property status() As String
        Public Property status_date() As Nullable(Of DateTime)
        Public Property network_id() As Long
        Public Property device_id() As String
        Public Property is_mobile() As Nullable(Of Boolean)

    End Class

    Public Class om_plugins

        Public Property plugin_id() As Long
        Public Property title() As String
        Public Property physical_path() As String

    End Class

    Public Class om_company_user

        Public Property company_user_id() As Long
        Public Property company_id() As Long
        Public Property user_id() As Long
        Public Property custom_group_updated_date() As Nullable(Of DateTime)
        Public Property custom_group_refresh_date() As Nullable(Of DateTime)
        Public Property client_setttings() As String

        ''' <summary>
        ''' company_id and Company describe the same link, and nothing in this class keeps them in
        ''' step when one of them changes.
        ''' </summary>
        Public Overridable Property Company As om_company_master
        Public Overridable Property User As om_user_master

    End Class

    Public Class om_company_master

        Public Property company_id() As Long
        Public Property company_name() As String
        Public Property company_code() As String
        Public Property created_date() As Nullable(Of DateTime)
        Public Property linkserver_registration_id() As String
        Public Property no_of_license() As Nullable(Of Long)

        ''' <summary>
        ''' The reverse side of om_company_user.Company, and Nothing until it is assigned.
        ''' </summary>
        Public Overridable Property CompanyUser As ICollection(Of om_company_user)

    End Class
    Public Class om_user_photo

        Public Property photo_id() As Long
        Public Property user_id() As Long
        Public Property photo_key() As String
        Public Property photo_format() As String
        Public Property updated_date() As Nullable(Of DateTime)

        ''' <summary>
        ''' Points to the same user as user_id, and this class does not keep the two consistent.
        ''' </summary>
        Public Overridable Property User As om_user_master

    End Class
End Namespace
