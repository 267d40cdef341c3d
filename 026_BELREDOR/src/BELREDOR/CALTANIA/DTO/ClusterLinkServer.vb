Imports System.Runtime.Serialization

Namespace BELREDOR.CALTANIA.DTO
    ''' <summary>
    ''' WCF data contract; only properties tagged DataMember are serialized, and every property here
    ''' carries that tag.
    ''' </summary>
    <DataContract()>
    Public Class ClusterLinkServer
        <DataMember()>
        Public Property ClusterLinkserverID As Integer
        <DataMember()>
        Public Property LinkserverIP As String = String.Empty
        <DataMember()>
        Public Property UniqueIdentificationName As String = String.Empty
        <DataMember()>
        Public Property UniqueID As Integer
        ''' <summary>
        ''' Starts at 1 January 1900 instead of Date's default value, so an unset time still
        ''' serializes as that fixed date.
        ''' </summary>
        <DataMember()>
        Public Property LastConnectedTime As Date = New DateTime(1900, 1, 1)
        <DataMember()>
        Public Property UserType As String = String.Empty
        <DataMember()>
        Public Property StatusMessage As String = String.Empty
        ''' <summary>
        ''' Holds entity objects of the om_share_user type, while ShareUser below holds the DTO
        ''' form, and both are serialized.
        ''' </summary>
        <DataMember()>
        Public Property IShareUser As IEnumerable(Of BELREDOR.CALTANIA.om_share_user)

        <DataMember()>
        Public Property ShareUser As List(Of BELREDOR.CALTANIA.DTO.ShareUser)

        ''' <summary>
        ''' These Nullable flags can stay Nothing, which is kept apart from False.
        ''' </summary>
        <DataMember()>
        Public Property AvailableNewUser As Nullable(Of Boolean)

        <DataMember()>
        Public Property LoginSuccess As Nullable(Of Boolean)

        <DataMember()>
        Public Property AcceptAllUsers As Nullable(Of Boolean)


    End Class
End Namespace
