''' <summary> The mt attribute of messages that a plug-in's server part handles (Drive: 023; the server's CTF.OtherProcess, which takes drive_file_data to its drive actions). </summary>
Public Enum Messages
    Drive = 5
End Enum
