' Stand-in for System.DirectoryServices.AccountManagement.PrincipalContext and its enums (Windows only; Mono does
' not ship it): a context is the directory's container at host[:port] (LDAP), searched and bound over Mono's
' System.DirectoryServices; without a container it is the directory's first naming context (its root DSE). Its
' connections are kept from their finalizer and end when the directory closes them (see KeepOpen).
Imports System.DirectoryServices
Imports System.Reflection

Namespace System.DirectoryServices.AccountManagement
    Public Enum ContextType
        Machine = 0
        Domain = 1
        ApplicationDirectory = 2
    End Enum

    Public Enum IdentityType
        SamAccountName = 0
        Name = 1
        UserPrincipalName = 2
        DistinguishedName = 3
        Sid = 4
        Guid = 5
    End Enum

    <Flags>
    Public Enum ContextOptions
        Negotiate = 1
        SimpleBind = 2
        SecureSocketLayer = 4
        Signing = 8
        Sealing = 16
        ServerBind = 32
    End Enum

    Public Class PrincipalContext
        Implements IDisposable

        Friend ReadOnly Root As DirectoryEntry

        Public Sub New(contextType As ContextType, name As String)
            Me.New(contextType, name, Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(contextType As ContextType, name As String, container As String)
            Me.New(contextType, name, container, Nothing, Nothing)
        End Sub

        Public Sub New(contextType As ContextType, name As String, userName As String, password As String)
            Me.New(contextType, name, Nothing, userName, password)
        End Sub

        Public Sub New(contextType As ContextType, name As String, container As String, userName As String, password As String)
            If String.IsNullOrEmpty(container) Then
                Dim dse As New DirectoryEntry("LDAP://" & name, userName, password, AuthenticationTypes.None)
                Dim search As New DirectorySearcher(dse, "(objectClass=*)", {"namingContexts"}, SearchScope.Base)
                Try
                    container = CStr(search.FindOne().Properties("namingContexts")(0))
                Finally
                    KeepOpen(search)
                End Try
            End If
            Root = New DirectoryEntry("LDAP://" & name & "/" & container, userName, password, AuthenticationTypes.None)
        End Sub

        ''' <summary>True when the directory takes a bind as this user with this password (an empty password would
        ''' bind anonymously, so it is refused).</summary>
        Public Function ValidateCredentials(userName As String, password As String, options As ContextOptions) As Boolean
            Dim user = UserPrincipal.FindByIdentity(Me, userName)
            If user Is Nothing OrElse String.IsNullOrEmpty(password) Then Return False
            Dim path = CType(user.GetUnderlyingObject(), DirectoryEntry).Path
            Dim bound As New DirectoryEntry(path, path.Substring(path.IndexOf("/"c, 8) + 1), password, AuthenticationTypes.None)
            Try
                bound.RefreshCache()
                Return True
            Catch ex As Exception
                Return False
            Finally
                KeepOpen(bound)
            End Try
        End Function

        ''' <summary>Takes the LDAP connection that this entry or searcher opened (its field _conn) from the finalizer:
        ''' Mono's LDAP client (Novell) ends a connection there or in Dispose by aborting its reader thread, which fails
        ''' (NullReferenceException, or SIGABRT) when that thread is ending too, and ends the process. The directory
        ''' closes idle connections, and the reader then ends its own; its connection is then collected unharmed.</summary>
        Friend Shared Sub KeepOpen(ldap As Object)
            Dim connection = ldap.GetType().GetField("_conn", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ldap)
            If connection IsNot Nothing Then GC.SuppressFinalize(connection)
        End Sub

        ''' <summary>Leaves the connections open (see KeepOpen).</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
