' Provides helpers for notification messages: JSON conversion through JavaScriptSerializer, random
' hex session ids and byte trimming. It also defines the plain data classes whose lowercase
' property names match the JSON keys, and the subscription type constants. Deserializing always
' targets NSArg. Serialization failures are swallowed, and the function then returns Nothing.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports BELREDOR.ValvaTec

Public Class NSFunc

    Public Shared Function TrimBytes(ByVal b() As Byte, ByVal length As Int16) As Byte()
        ' An upper bound of length - 1 gives an array of exactly length bytes. A length larger
        ' than b makes Array.Copy throw.
        Dim _b(length - 1) As Byte
        Array.Copy(b, _b, length)
        Return _b
    End Function

    Public Shared Function MessageDeserialize(ByVal b As Byte()) As NSArg
        Try
            Dim data As String = Func.BytesToString(b)
            Dim Serializer As New JavaScriptSerializer()
            ' If conversion or parsing throws, the empty Catch falls through and the function
            ' returns Nothing.
            Return Serializer.Deserialize(Of NSArg)(data)
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function MessageSerialize(Of T)(obj As T) As String
        Try
            Dim Serializer As New JavaScriptSerializer()
            Return Serializer.Serialize(obj)
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function CreateSessionId() As String
        Dim rd As RandomNumberGenerator = RandomNumberGenerator.Create()
        ' Byte(3) holds four bytes, so the id is eight lowercase hex characters.
        Dim randomNumber As Byte() = New Byte(3) {}
        rd.GetBytes(randomNumber)
        Return HexToString(randomNumber)
    End Function

    Public Shared Function HexToString(ByVal buf() As Byte) As String
        Dim sb As Text.StringBuilder = New Text.StringBuilder()

        For Each b As Byte In buf
            ' "x2" pads to two lowercase digits: the bytes 10 and 255 become "0a" and "ff".
            sb.Append(b.ToString("x2"))
        Next

        Return sb.ToString()
    End Function

End Class

Public Class NSArg

    ''' <summary>
    ''' Brackets are required because Event is a Visual Basic keyword; the serialized name is still
    ''' "event".
    ''' </summary>
    Public Property [event] As String
    Public Property user_id As String
    Public Property entity_id As String
    Public Property uid As String
    Public Property wall_type As String

End Class

Public Class NotificationDetails

    Public Property posted_by As String
    Public Property to_id As String
    Public Property to_type As String
    Public Property module_type As String
    Public Property module_id As String
    Public Property last_updated As String
    Public Property entity_id As String
    Public Property wall_type As String
    Public Property users As String
    Public Property module_action As String
    Public Property comment_id As String
End Class

Public Class WebSocketSubscribeType
    Public Const SUBSCRIBE_WALL As String = "subscribe_wall"
    Public Const SUBSCRIBE_ALL As String = "subscribe_all"
    Public Const SUBSCRIBE_USER As String = "subscribe_user"

End Class
