' Stand-in for System.DirectoryServices.AccountManagement.UserPrincipal (Windows account look-up), which Mono
' does not ship. Current answers with the signed-in account of the machine; FindByIdentity searches the context's
' directory for a person by Active Directory's attribute of the identity type.
Imports System.DirectoryServices

Namespace System.DirectoryServices.AccountManagement
    Public Class UserPrincipal
        ' The directory attribute of each IdentityType.
        Private Shared ReadOnly _attributes As String() = {"sAMAccountName", "cn", "userPrincipalName", "distinguishedName", "objectSid", "objectGUID"}
        Private ReadOnly _entry As DirectoryEntry

        Private Sub New(entry As DirectoryEntry)
            _entry = entry
        End Sub

        Public Shared ReadOnly Property Current As UserPrincipal
            Get
                Return New UserPrincipal(Nothing)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Environment.UserName
            End Get
        End Property

        ''' <summary>The user whose attribute of any identity type is this value, or Nothing.</summary>
        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As UserPrincipal
            Return Find(context, String.Concat(_attributes.Select(Function(a) Match(a, identityValue))), "|")
        End Function

        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            Return Find(context, Match(_attributes(identityType), identityValue), "&")
        End Function

        Private Shared Function Match(attribute As String, value As String) As String
            Dim escaped = String.Concat(value.Select(Function(c) If("*()\".Contains(c) OrElse c = ControlChars.NullChar, "\" & AscW(c).ToString("x2"), c.ToString())))
            Return String.Format("({0}={1})", attribute, escaped)
        End Function

        Private Shared Function Find(context As PrincipalContext, filter As String, op As String) As UserPrincipal
            Dim search As New DirectorySearcher(context.Root, String.Format("(&(objectClass=person)({0}{1}))", op, filter))
            Try
                Dim found = search.FindOne()
                Return If(found Is Nothing, Nothing, New UserPrincipal(found.GetDirectoryEntry()))
            Finally
                PrincipalContext.KeepOpen(search)
            End Try
        End Function

        ''' <summary>From the entry's userAccountControl (bit 2: disabled); Nothing where the entry has none.</summary>
        Public ReadOnly Property Enabled As Boolean?
            Get
                Dim control = _entry.Properties("userAccountControl").Value
                If control Is Nothing Then Return Nothing
                Return (CInt(control) And 2) = 0
            End Get
        End Property

        Public Function GetUnderlyingObject() As Object
            Return _entry
        End Function
    End Class
End Namespace
