' Defines the two leave kinds, numbered explicitly from 1 rather than 0.
Namespace OMDB.DTO

Public Enum LeaveDuration
    PERMISSION = 1
    Leave = 2
End Enum


End Namespace
