Imports System.Runtime.Serialization

Namespace BELREDOR.CALTANIA.DTO
    ''' <summary>
    ''' WCF data contract used for the ShareUser list of ClusterLinkServer, and every property is a
    ''' DataMember.
    ''' </summary>
    <DataContract()> _
    Public Class ShareUser
        <DataMember()> _
        Public Property ShareUserID As Integer
        <DataMember()> _
        Public Property ClusterLinkserverID As Integer
        <DataMember()> _
        Public Property UserID As Integer
        <DataMember()> _
        Public Property GroupID As Integer
        <DataMember()> _
        Public Property DisplayName As String = String.Empty
        ''' <summary>
        ''' Nullable, so an unset state stays Nothing, apart from False.
        ''' </summary>
        <DataMember()> _
        Public Property IsAccepted As Nullable(Of Boolean)
    End Class
End Namespace
