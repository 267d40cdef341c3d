' Creates 20×20 avatar images: a square filled with a palette color and the first letter of a name
' drawn in white. The color is picked from a 12-entry palette by the first character's code modulo
' the palette length, so the same first letter always gets the same color. Init must run first to
' fill the palette. Each image is also saved as a PNG in DESK_TEMP_PROFILE_PATH, named after that
' letter, so names that share a first letter write to the same file.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports BELREDOR.Common
Imports System.IO
Imports System.Drawing.Text
Public Class LetterImage
    ''' <summary>
    ''' An upper bound of 11 gives 12 slots, indexes 0 to 11, which match the modulo in
    ''' GetLetterStringColor.
    ''' </summary>
    Private Shared _userLetterColor(11) As String
    Public Shared Sub Init()
        CreateUserColorarray()
    End Sub
    Private Shared Sub CreateUserColorarray()
        _userLetterColor(0) = "#AB47BC" : _userLetterColor(1) = "#689F38" : _userLetterColor(2) = "#00897B" : _userLetterColor(3) = "#5D4037"
        _userLetterColor(4) = "#F4511E" : _userLetterColor(5) = "#78909C" : _userLetterColor(6) = "#E91E63" : _userLetterColor(7) = "#EF6C00"
        _userLetterColor(8) = "#9C27B0" : _userLetterColor(9) = "#3F51B5" : _userLetterColor(10) = "#0097A7" : _userLetterColor(11) = "#039BE5"
    End Sub
    Public Shared Function CreateLetterImage(ByVal name As String) As Image
        Try
            Dim imgPath As String
            Dim sourChar As String = GetFirstLetter(name)
            imgPath = GetLetterPath(name)
            Dim recPointY As Integer = 3
            Dim fontSize As Integer = 8

            Using strf As New StringFormat()
                strf.Alignment = StringAlignment.Center
                ' The bitmap is outside any Using because it is returned to the caller.
                Dim letterPic As Bitmap = New Bitmap(20, 20)
                Using fnt As Font = New Font("Arial", fontSize), graphic As Graphics = Graphics.FromImage(letterPic)
                ' StringFormat centers the letter only horizontally; a top offset of 3 pixels
                ' places the 8-point letter inside the 20-pixel square.
                Dim rec As New Rectangle(0, recPointY, 20, 20)
                Using fcolor As New SolidBrush(GetLetterColor(name)), whiteBrush As New SolidBrush(Color.White)
                graphic.FillRectangle(fcolor, 0, 0, 20, 20)
                graphic.DrawString(sourChar.ToUpper(), fnt, whiteBrush, rec, strf)
                End Using
                End Using
                ' Saves over any earlier file for the same letter.
                letterPic.Save(imgPath)
                ' Using disposes the drawing objects. The returned bitmap stays with the caller.
                ' On failure the function returns Nothing.
                Return letterPic
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Shared Function GetLetterColor(ByVal name As String) As Color
        Try
            ' If anything fails, the function returns the default Color, which is Color.Empty.
            Return ColorTranslator.FromHtml(GetLetterStringColor(name))
        Catch ex As Exception : LogData(ex) : End Try
    End Function
    Public Shared Function GetLetterStringColor(ByVal name As String) As String
        Try
            ' Example: "Bob" starts with "B", code 66, and 66 Mod 12 = 6 gives "#E91E63". An empty
            ' name turns into character 0 and gives index 0.
            Dim letterValue As Integer = AscW(CChar(GetFirstLetter(name))) Mod _userLetterColor.Length
            Return _userLetterColor(letterValue)
        Catch ex As Exception : LogData(ex) : End Try
    End Function
    Public Shared Function GetFirstLetter(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then Return String.Empty
        ' Left keeps the case of the first character, so "a" and "A" produce different letters and
        ' different file names.
        Return Left(name, 1)
    End Function
    ''' <summary>
    ''' No return type is declared, so the path is returned as Object; "Bob" gives "B.png" and an
    ''' empty name gives ".png".
    ''' </summary>
    Public Shared Function GetLetterPath(ByVal name As String)
        Dim letter As String = GetFirstLetter(name)
        Return Path.Combine(DESK_TEMP_PROFILE_PATH, String.Format("{0}.png", letter))
    End Function
End Class
