' Declares a private enumeration inside the partial mail display form, distinguishing all users
' (0) from all departments (1).
Imports BELREDOR.Common
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.File

Partial Public Class frmMailDisplay
    Inherits Details
    Implements IMailForm

    Private Enum AllUsersType
        AllUsers = 0
        AllDepartments = 1
    End Enum

End Class
