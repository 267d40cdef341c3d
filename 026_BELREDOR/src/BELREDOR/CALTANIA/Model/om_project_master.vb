Namespace BELREDOR.CALTANIA.Model
''' <summary>
''' Holds one project record as plain auto-properties with no logic, so each value is returned
''' exactly as assigned and nothing is validated or derived. project_master_id and company_id are
''' non-nullable Long and read zero until set. The active flag and all six date properties are
''' Nullable, so an unknown value stays Nothing instead of a default. project_key_formated is stored
''' independently of project_key and is not computed from it here.
''' </summary>
Public Class om_project_master
    Public Property project_master_id As Long
    Public Property project_key As String
    Public Property company_id As Long
    Public Property project_name As String
    Public Property status As String
    Public Property priority As String
    Public Property category As String
    Public Property milestone As String
    Public Property keywords As String
    Public Property owner_id As String
    Public Property green_light As String
    Public Property yellow_light As String
    Public Property red_light As String
    Public Property active As Nullable(Of Boolean)
    Public Property notes As String
    Public Property notes2 As String
    Public Property created_date As Nullable(Of DateTime)
    Public Property updated_date As Nullable(Of DateTime)
    Public Property std_start_date As Nullable(Of DateTime)
    Public Property std_end_date As Nullable(Of DateTime)
    Public Property adp_start_date As Nullable(Of DateTime)
    Public Property adp_end_date As Nullable(Of DateTime)
    Public Property project_key_formated As String
End Class
End Namespace
