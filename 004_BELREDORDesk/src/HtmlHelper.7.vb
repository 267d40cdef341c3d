' Supports ticket and message views. It maps single-letter ticket status codes to button CSS
' classes and to display words, and maps those words back to codes. It also formats timestamps
' relative to today and saves images into APP_TEMP_PATH, returning them as file URIs. The
' remaining helpers pick a resource image or a value depending on whether Template.IS_DARK_THEME
' is set. All members are Shared and stateless, apart from files written to the temp folder.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports BELREDOR.Common
Imports System.IO
Imports System.Drawing.Text
Partial Public Class HtmlHelper
#Region "Ticket Class"
    ''' <summary>
    ''' Any code not listed, including "O" or an empty string, falls to "btn-open".
    ''' </summary>
    Public Shared Function GetTicketTypeClass(ByVal type As String) As String
        Dim c As String = String.Empty
        'H=Pending,O=Open,P=Progress,C=Closed,S=Spam,T=Trash
        Select Case type
            Case "H" : c = "btn-pending"
            Case "P" : c = "btn-progress"
            Case "S" : c = "btn-spam"
            Case "T" : c = "btn-trash"
            Case "C" : c = "btn-closed"
            Case Else : c = "btn-open"
        End Select
        Return c
    End Function
    ''' <summary>
    ''' ConvertTicketTypeDescriptionToShort is the inverse mapping for the six known statuses.
    ''' Anything unrecognised becomes Open in both directions: "X" gives "Open", which gives "O".
    ''' </summary>
    Public Shared Function ConvertTicketTypeToDescription(ByVal type As String) As String
        Dim t As String
        Select Case type
            Case "H" : t = "Pending"
            Case "P" : t = "Progress"
            Case "S" : t = "Spam"
            Case "T" : t = "Trash"
            Case "C" : t = "Closed"
            Case Else : t = "Open"
        End Select
        Return t
    End Function
    Public Shared Function ConvertTicketTypeDescriptionToShort(ByVal type As String) As String
        Dim t As String
        Select Case type
            Case "Pending" : t = "H"
            Case "Progress" : t = "P"
            Case "Spam" : t = "S"
            Case "Trash" : t = "T"
            Case "Closed" : t = "C"
            Case Else : t = "O"
        End Select
        Return t
    End Function
#End Region
    ''' <summary>
    ''' No return type is declared, so the result is typed as Object. DateDiff counts calendar-day
    ''' boundaries, not 24-hour spans: 23:50 yesterday gives 1 and shows as "Yesterday" with the
    ''' time.
    ''' </summary>
    Public Shared Function GetDateString(ByVal dt As Date)
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return dt.ToShortTimeString
            Case 1
                Return String.Format("Yesterday {0}", dt.ToShortTimeString)
            ' Older days and future dates (which give a negative difference) land here. The year
            ' and a space are prefixed only when the year differs from the current one, giving
            ' text such as "Mar, 05 10:15 AM" for the current year.
            Case Else
                Return String.Format("{0} {1}", IIf(dt.Year = Now.Year, "", dt.Year & " ") & dt.ToString("MMM, dd"), dt.ToShortTimeString)
        End Select
    End Function
    Public Shared Function ToLocalTime(ByVal dt As Date) As DateTime
        ' Date.ToLocalTime treats a Date with Unspecified kind as UTC and returns a Local-kind
        ' Date unchanged.
        Return dt.ToLocalTime
    End Function
    Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String, Optional needApostropheConvert As Boolean = True) As String
        Try
            Dim strFullPath As String = Path.Combine(APP_TEMP_PATH, fileName)
            ' The file name works as a cache key: if a file with that name already exists, img is
            ' not saved and the existing file is used.
            If Not IO.File.Exists(strFullPath) Then
                img.Save(strFullPath)
            End If
            Dim url As Uri = New Uri(strFullPath, True)
            strFullPath = url.AbsoluteUri
            If needApostropheConvert Then
                strFullPath = Plugin.ConvertApostrophe(strFullPath)
            End If
            Return strFullPath
        Catch ex As Exception
            ' Any failure, such as a save error or a bad path, returns an empty string without
            ' logging.
            Return ""
        End Try
    End Function
    Public Shared Function GetResourceImage(imgName As String, darkImgName As String) As Image
        ' In the dark theme, the dark variant's name replaces imgName before the lookup.
        If Template.IS_DARK_THEME Then
            imgName = darkImgName
        End If
        Return GetResourceImage(imgName)
    End Function
    Public Shared Function GetResourceImage(imgName As String) As Image
        ' ResourceManager.GetObject returns Nothing for an unknown name, and the value is returned
        ' as an Image.
        Return My.Resources.ResourceManager.GetObject(imgName)
    End Function
    Public Shared Function GetTemplateValue(val1 As String, val2 As String) As String
        ' val1 is the light-theme value and val2 the dark-theme value.
        If Template.IS_DARK_THEME Then
            Return val2
        Else
            Return val1
        End If
    End Function

End Class
