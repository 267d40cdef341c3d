Imports System.Data.Entity

Namespace OMDB.DTO
    ''' <summary>
    ''' Indicates the state of the leave application 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum LeaveStaus
        ''' <summary>
        ''' Indicate a pending state, which typically occured in un-decided leave application
        ''' </summary>
        ''' <remarks></remarks>
        PENDING = 0

        ''' <summary>
        ''' Indicate a approved state which occured, when the adim/manager approved the application
        ''' </summary>
        ''' <remarks></remarks>
        APPROVED = 1

        ''' <summary>
        ''' Indicate a denied state which occured, when the adim/manager denied the application
        ''' </summary>
        ''' <remarks></remarks>
        DENIED = 2

        ''' <summary>
        ''' Indicate a cancel request state which occured, when the staff him reqested to canceling an 
        ''' approved leave appliction
        ''' </summary>
        ''' <remarks></remarks>
        CANCEL_REQUEST = 3
    End Enum
End Namespace
