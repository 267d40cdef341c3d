Imports System.Collections
Imports System.Net.Sockets
Imports System.Text
Imports System.Security.Cryptography

Imports BELREDOR
Imports BELREDOR.ValvaTec
Imports OM.Internet
Imports OM.OMLinkServerDB.OMLinkServerDB
Imports System

''' <summary>
''' A plain data holder. Files starts as an empty Hashtable and bolFile as False; the strings are
''' Nothing until set.
''' </summary>
Public Class RemoteUser
    ''' <summary>
    ''' mL_Id and mUser_Id are independent 64-bit fields. Both stay 0 until assigned, and nothing
    ''' here checks their range or keeps them consistent with each other.
    ''' </summary>
    Private mL_Id As Int64
    Private mUser_Id As Int64
    Private mUser_Name As String
    Private mEmail As String
    Private mDisplay_Name As String
    Private mGroup_Name As String
    Private mHost_Name As String
    Private mbolFile As Boolean = False
    ''' <summary>
    ''' Because this is typed as Object, any value can be stored here. A caller must cast it back to
    ''' the socket type it expects, and a wrong cast fails only where the value is used.
    ''' </summary>
    Private mToUserSocket As Object
    ''' <summary>
    ''' Each instance gets its own table when it is created. The Files setter replaces only the
    ''' reference, so an assigned table is shared with the caller. Assigning Nothing makes Files
    ''' return Nothing afterwards.
    ''' </summary>
    Private mFiles As New Hashtable
    Private mFilterType As String
    Private mFilterUsers As String
    Private mDetails As String

    ''' <summary>
    ''' Like every property in this class, L_Id only stores and returns its field. A zero or
    ''' negative id is accepted unchanged, and string properties accept Nothing or "" the same way.
    ''' </summary>
    Public Property L_Id() As Int64
        Get
            Return mL_Id
        End Get
        Set(ByVal Value As Int64)
            mL_Id = Value
        End Set
    End Property
    Public Property User_Id() As Int64
        Get
            Return mUser_Id
        End Get
        Set(ByVal Value As Int64)
            mUser_Id = Value
        End Set
    End Property
    Public Property User_Name() As String
        Get
            Return mUser_Name
        End Get
        Set(ByVal Value As String)
            mUser_Name = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal Value As String)
            mEmail = Value
        End Set
    End Property
    Public Property Host_Name() As String
        Get
            Return mHost_Name
        End Get
        Set(ByVal Value As String)
            mHost_Name = Value
        End Set
    End Property
    Public Property Display_Name() As String
        Get
            Return mDisplay_Name
        End Get
        Set(ByVal Value As String)
            mDisplay_Name = Value
        End Set
    End Property
    Public Property Group_Name() As String
        Get
            Return mGroup_Name
        End Get
        Set(ByVal Value As String)
            mGroup_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' bolFile and Files are not linked. Setting the flag neither fills nor clears the table, and
    ''' adding entries to the table does not set the flag.
    ''' </summary>
    Public Property bolFile() As Boolean
        Get
            Return mbolFile
        End Get
        Set(ByVal value As Boolean)
            mbolFile = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the live table rather than a copy. Callers that add or remove entries
    ''' change this object's state directly.
    ''' </summary>
    Public Property Files() As Hashtable
        Get
            Return mFiles
        End Get
        Set(ByVal value As Hashtable)
            mFiles = value
        End Set
    End Property
    Public Property ToUserSocket() As Object
        Get
            Return mToUserSocket
        End Get
        Set(ByVal Value As Object)
            mToUserSocket = Value
        End Set
    End Property
    Public Property FilterType() As String
        Get
            Return mFilterType
        End Get
        Set(ByVal value As String)
            mFilterType = value
        End Set
    End Property
    Public Property FilterUsers() As String
        Get
            Return mFilterUsers
        End Get
        Set(ByVal value As String)
            mFilterUsers = value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return mDetails
        End Get
        Set(ByVal value As String)
            mDetails = value
        End Set
    End Property
End Class

''' <summary>
''' A user type whose socket overrides do nothing. Received bytes, disconnects and sends are all
''' dropped for this type.
''' </summary>
Public Class RUser
    Inherits OMUser.User

    ''' <summary>
    ''' These fields mirror RemoteUser's, but RUser inherits from OMUser.User rather than
    ''' RemoteUser. Values must therefore be copied member by member to move a user between the two
    ''' types.
    ''' </summary>
    Private _userName As String
    Private _email As String
    Private _hostName As String
    Private _displayName As String
    Private _groupName As String
    Private _bolFile As Boolean
    ''' <summary>
    ''' The Files setter can swap this per-instance table for one shared with the caller, or for
    ''' Nothing.
    ''' </summary>
    Private _files As New Hashtable
    Private _toUserSocket As Object
    Private _filterType As String
    Private _filterUsers As String
    Private _details As String
    ''' <summary>
    ''' This builder lives as long as the instance and keeps its text between SplitData calls. Only
    ''' SplitData's loop replaces it.
    ''' </summary>
    Private _receivedData As New System.Text.StringBuilder

#Region " Public Properties "

    '---------------------------------------------------------------------------------
    Public Property User_Name() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            _userName = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property Host_Name() As String
        Get
            Return _hostName
        End Get
        Set(ByVal Value As String)
            _hostName = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property Display_Name() As String
        Get
            Return _displayName
        End Get
        Set(ByVal Value As String)
            _displayName = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property Group_Name() As String
        Get
            Return _groupName
        End Get
        Set(ByVal Value As String)
            _groupName = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property bolFile() As Boolean
        Get
            Return _bolFile
        End Get
        Set(ByVal value As Boolean)
            _bolFile = value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property Files() As Hashtable
        Get
            Return _files
        End Get
        Set(ByVal value As Hashtable)
            _files = value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property ToUserSocket() As Object
        Get
            Return _toUserSocket
        End Get
        Set(ByVal Value As Object)
            _toUserSocket = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property FilterType() As String
        Get
            Return _filterType
        End Get
        Set(ByVal value As String)
            _filterType = value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property FilterUsers() As String
        Get
            Return _filterUsers
        End Get
        Set(ByVal value As String)
            _filterUsers = value
        End Set
    End Property

    '---------------------------------------------------------------------------------
    Public Property Details() As String
        Get
            Return _details
        End Get
        Set(ByVal value As String)
            _details = value
        End Set
    End Property

    ''' <summary>
    ''' IsClusterUser is False unless set.
    ''' </summary>
    Public Property IsClusterUser As Boolean
#End Region

    '---------------------------------------------------------------------------------
    Protected Overrides Sub OnReceived(ByVal s As OMSockets.OMConnection, ByVal b() As Byte)

    End Sub

    '---------------------------------------------------------------------------------
    Protected Overrides Sub onDisconnected(ByVal s As OMSockets.OMConnection, ByVal e As System.EventArgs)

    End Sub

    '---------------------------------------------------------------------------------
    Public Overrides Sub Send(ByVal b() As Byte)

    End Sub

    ''' <summary>
    ''' Neither Send overload calls MyBase, so bytes or elements passed to either one are not
    ''' forwarded anywhere.
    ''' </summary>
    Public Overrides Sub Send(ByVal el As Element)

    End Sub

    '---------------------------------------------------------------------------------
    Private Sub SplitData(ByVal strData As String)
        ' Exceptions from logging or splitting are caught and written to the log, and the method
        ' then returns normally. A failure in the Catch block's own log write would still
        ' propagate.
        Try
            ' The raw input is logged before it is split.
            Func.AppendFile(strData & vbNewLine)
            ' The Visual Basic Split function returns one element holding "" for an empty input.
            ' In that case UBound is 0, the loop body never runs, and "" is appended to the
            ' existing text.
            Dim dataList As String() = Split(strData, ";")

            ' i is declared outside the loop so its final value can index the last element
            ' afterwards. For "a;b;c", UBound is 2, the loop runs with i at 0 and 1, and it exits
            ' with i equal to 2.
            Dim i As Integer
            ' After the loop, i equals UBound, so only the last part is kept. "a;b;c" leaves the
            ' builder holding "c". Input with no ";" skips the reset, so the text is appended to
            ' whatever is already there.
            For i = 0 To UBound(dataList) - 1
                ' A new builder is created on every pass, but only the last one survives. The
                ' earlier ones are discarded without being used.
                _receivedData = New StringBuilder()
            Next i

            ' A trailing separator leaves an empty last part. For "a;", the parts are "a" and "",
            ' so the builder is reset and then holds nothing.
            _receivedData.Append(dataList(i))
        Catch ex As Exception
            ' Only the exception message is logged. _receivedData may be left reset or partly
            ' updated, depending on which step threw.
            Func.AppendFile("*** Error in Split_Data: " & ex.Message)
        End Try
    End Sub

End Class
