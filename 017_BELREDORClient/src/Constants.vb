''' <summary>Settings of the client connection.</summary>
Public Module Constants
    ''' <summary>The folder, under the user's application data, that holds the client's logs.</summary>
    Public Const PRODUCT_FOLDER_NAME As String = "BELREDOR"
    ''' <summary>Set by XMPPClient before each connect.</summary>
    Public IS_FULL_SSL As Boolean
End Module

Public Enum KnownFolder
    RoamingAppData
    LocalAppDataLow
End Enum

Public NotInheritable Class KnownFolders
    Public Shared Function GetPath(folder As KnownFolder) As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    End Function
End Class
