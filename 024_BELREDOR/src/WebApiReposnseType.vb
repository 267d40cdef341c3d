''' <summary>
''' Web API response kinds numbered 1 to 11, which leaves zero unnamed.
''' </summary>
Public Enum WebApiReposnseType
    GetUsers = 1
    SaveUser = 2
    DeleteUser = 3
    GetGroups = 4
    SaveGroup = 5
    DeleteGroup = 6
    GetChatRooms = 7
    SaveChatRoom = 8
    DeleteChatRoom = 9
    GetAutocompleteUsers = 10
    GetChatLogs = 11
End Enum
