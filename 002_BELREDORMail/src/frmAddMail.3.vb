' Declares one public label field on the frmAddMail form, which derives from
' BELREDOR.Plugin.Details, as one part of a partial class.
Imports System.Drawing.Printing
Imports BELREDOR.File
Imports BELREDOR.OMDB.MySql
Imports BELREDOR.User
Imports System.Windows.Forms.ListBox
Imports NHunspellExtender

Imports BELREDOR.Packet

Imports BELREDOR.Common

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details


#Region " Menu Attachment "

#End Region

    ''' <summary>
    ''' WithEvents lets methods in any part of this class handle this label's events through Handles
    ''' clauses.
    ''' </summary>
    Public WithEvents lblnotifyRemind As System.Windows.Forms.Label

#Region "pnlFromUser"

#End Region
End Class
