' Plain record of an id, an IP address string and a non-nullable Boolean flag, with no logic.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel.DataAnnotations

Namespace BELREDOR.CALTANIA.Model
Public Class om_rangeip
    Public Property rangeip_id As Long
    Public Property ipaddress As String
    Public Property is_single As Boolean
End Class
End Namespace
