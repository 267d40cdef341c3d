' Friend-only enum with one member, SyncTask, set to hexadecimal &H76.
Namespace BELREDOR.Plugin
    Friend Enum CAD
        SyncTask = &H76
    End Enum
End Namespace
