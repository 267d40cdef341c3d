' Holds the designer-generated part of the note-adding form: cleanup of its component container,
' plus the fields the form keeps between calls.
Imports System.Drawing.Drawing2D
Imports System.Resources
Imports System.Security.Permissions
Imports System.Threading
Imports System.Runtime.InteropServices
Imports BELREDOR.Common
Imports System.Timers
Imports BELREDOR.OMDB.DTO
Imports System.ComponentModel
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only explicit disposal releases the components; calls from the finalizer skip them.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally so base cleanup still runs if component disposal throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

#Region "Declare Variables"

    Dim _content As String
    Dim _htmlDocument As mshtml.IHTMLDocument2
    ''' <summary>
    ''' Public, so other code can read or replace this list directly.
    ''' </summary>
    Public _sharedUserList As List(Of BELREDOR.OMDB.DTO.NotesUser)
    Public NotesRole As String
    Private _savingNotes As Boolean

#End Region

End Class
