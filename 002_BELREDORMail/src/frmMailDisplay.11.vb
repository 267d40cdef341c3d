' Declares, in this part of the mail display form, a private enumeration separating an all-users
' choice from an all-departments choice.
Imports BELREDOR.Plugin
Imports BELREDOR.Common

Imports BELREDOR.User
Imports BELREDOR.File
Imports OM.Packet
Imports BELREDOR.OMDB.DAL
Imports BELREDOR.OMDB.DTO

Partial Public Class frmMailDisplay

    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm


#Region "Enumerators"

    Private Enum AllUsersType

        ''' <summary>
        ''' Explicit values pin each member to a fixed integer, so integer conversions stay the same
        ''' if members are reordered.
        ''' </summary>
        AllUsers = 0
        AllDepartments = 1

    End Enum

#End Region

End Class
