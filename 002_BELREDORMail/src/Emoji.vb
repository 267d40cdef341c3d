' Hosts an emoji picker in a WebBrowser control, with a panel that highlights the grid cell under
' the mouse. On load, a fixed HTML shell is written into the browser. The EmojiScript helper is
' attached as the page's scripting object, and stylesheet and script text from EmojiMenu are
' injected before the page functions are invoked. The panel keeps the last mouse position and
' turns it into a highlighted cell each time it paints. The form hides and disposes itself once it
' loses focus or is deactivated, so each instance is used only once.
Imports System.IO
Imports System.Windows.Forms
Imports mshtml
Imports System.Drawing

Public Class Emoji

     Private xpvista As Boolean = False 'check OS IE 9 on vista or xp IE9 xp does not display emoji normally
     Private _htmlDocument As IHTMLDocument2
     Public EmojiScript As EmojiScriptHelper 'object for scripting work
     ''' <summary>
     ''' Height of one grid cell in pixels; the cell width is the literal 25 used in GetRectangle.
     ''' </summary>
     Private Const IMG_SIZE As Integer = 26

     Private _currentPos As Point
     Private _selectedPos As Point

     ''' <summary>
     ''' Holds the owner object passed to the constructor, kept as Object with no typed use here.
     ''' </summary>
     Public fchat As Object
     Private _ieversion As String = ""
     ''' <summary>
     ''' InitializeComponent must run first so webEmoji exists before the load handler touches it;
     ''' the script helper receives this form.
     ''' </summary>
     Public Sub New(ByVal frm As Object)

          ' This call is required by the Windows Form Designer.
          InitializeComponent()

          fchat = frm
          EmojiScript = New EmojiScriptHelper(Me)
          ' Add any initialization after the InitializeComponent() call.
     End Sub

     ''' <summary>
     ''' Setup runs only while the browser has no document, so the shell, scripting object and
     ''' injected styles are set once. Any exception is discarded.
     ''' </summary>
     Private Sub Emoji_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

          Try 'blank white screen or not writen issue
               webEmoji.IsWebBrowserContextMenuEnabled = False
               If webEmoji.Document Is Nothing Then
                    'initialize document or reload document
                    BrowserControlDocumentWrite()
                    If webEmoji.ObjectForScripting Is Nothing Then
                         'script helper add an object for scripting for browser control
                         webEmoji.ObjectForScripting = EmojiScript
                    End If
                    AssignStyleSheet(webEmoji)
               End If

          Catch ex As Exception

          End Try
     End Sub

     ''' <summary>
     ''' The shell provides the 'emoji-box' container inside the 'nano' and 'nano-content' wrappers,
     ''' and the X-UA-Compatible meta asks IE for its newest document mode.
     ''' </summary>
     Private Sub BrowserControlDocumentWrite()
          Try 'write document is important if not then some broken empty spaces trapped inside
               If webEmoji.Document Is Nothing Then
                    webEmoji.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head>" & _
                                             "<body><div id='about' class='nano'>" & _
                                             "<div class='nano-content'><div id='emoji-box'></div></div></div></body></html>"
                    webEmoji.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head>" & _
                                             "<body><div id='about' class='nano'>" & _
                                             "<div class='nano-content'><div id='emoji-box'></div></div></div></body></html>")
               End If

          Catch ex As Exception

          End Try
     End Sub
     Public Sub SetIEVersion(ByVal st As String)
          _ieversion = st
     End Sub
     ''' <summary>
     ''' The stylesheet and script element are added to the head before any InvokeScript call, so
     ''' the page already holds the injected script when 'emojishow' and 'refresh' run.
     ''' </summary>
     Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
          Try 'External Java Script file inject into blank page for outer work
               Dim htmlDoc As IHTMLDocument2 = DirectCast(wBrowser.Document.DomDocument, IHTMLDocument2)
               Dim style As Object = DirectCast(htmlDoc.createStyleSheet("", 0), IHTMLStyleSheet2)
               style.cssText = EmojiMenu.GetStyles
               Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
               Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
               Dim element As IHTMLScriptElement = DirectCast(s.DomElement, IHTMLScriptElement)
               element.text = EmojiMenu.GetJavascript
               head.AppendChild(s)
               If wBrowser.Document IsNot Nothing Then

                    wBrowser.Document.InvokeScript("emojishow")
                    wBrowser.Document.InvokeScript("refresh")
                    ' When the reported version is below 9, the whole picker page is replaced by a
                    ' plain notice.
                    If CInt(GetIEVersion()) < 9 Then 'if IE is less than 9

                         webEmoji.DocumentText = "<html><body style='text-align: center;margin-top: 60px; color: #D3D3D3;-ms-user-select:none;'><font size='2'><div>Internet Explorer 9 browser is required for Smiley Picker<div></font></body></html>"
                         webEmoji.Document.Write("<html><body style='text-align: center;margin-top: 60px; color: #D3D3D3;-ms-user-select:none;'><font size='2'><div>Internet Explorer 9 browser is required for Smiley Picker<div></font></body></html>")

                    End If

               End If
          Catch ex As Exception
          End Try
     End Sub
     ''' <summary>
     ''' Runs the page's 'msieversion' function and then returns whatever SetIEVersion last stored,
     ''' which starts as an empty string.
     ''' </summary>
     Public Function GetIEVersion() As String
          webEmoji.Document.InvokeScript("msieversion")
          Return _ieversion
     End Function
     ''' <summary>
     ''' Re-runs the page's 'refresh' after every resize so the emoji layout fits the new size.
     ''' </summary>
     Private Sub Emoji_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
          Try 'after resizing emoji in click reload page
               If Not webEmoji.Document Is Nothing Then
                    webEmoji.Document.InvokeScript("refresh")
               End If

          Catch ex As Exception

          End Try
     End Sub
#Region "Panel Emoji"
     ''' <summary>
     ''' Maps the mouse position to a cell and records it in _selectedPos as a side effect. Example:
     ''' mouse (130, 60) gives column 130\25 = 5 and row 60\26 = 2. The rectangle is then at
     ''' (5*25+5, 2*26+5) = (130, 57), sized 25x26. Columns are clamped to 0–7 and rows to 0–5.
     ''' </summary>
     Private Function GetRectangle() As Rectangle
          Dim X As Integer = _currentPos.X
          Dim Y As Integer = _currentPos.Y

          Dim Px As Integer = X \ 25 'the amount of pictures (25 is image width)
          Dim Py As Integer = Y \ IMG_SIZE

          Dim offset As Integer = 5

          If Px > 7 Then 'maximum
               Px = 7
          End If

          If Py > 5 Then 'maximum
               Py = 5
          End If

          _selectedPos = New Point(Px, Py)

          Px = Px * 25
          Py = Py * IMG_SIZE

          Return New Rectangle(New Point(Px + offset, Py + offset), New Size(25, IMG_SIZE))
     End Function

     ''' <summary>
     ''' Draws the rounded panel border, then the highlighted cell, so _selectedPos is refreshed on
     ''' every paint.
     ''' </summary>
     Private Sub Panel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
          'drawing selected rectangle on Panel1
          Using borderPen As New Pen(Color.LightBlue, 1.0F)
               BELREDOR.Common.GraphicsHelper.DrawRoundedRectangle(e.Graphics, borderPen, Panel1.ClientRectangle, 2)
          End Using
          Using cellPen As New Pen(Color.LightBlue, 1.0F)
               BELREDOR.Common.GraphicsHelper.DrawRoundedRectangleByAddArc(e.Graphics, cellPen, GetRectangle, 5)
          End Using
     End Sub
     ''' <summary>
     ''' Only stores the position; the highlight moves on the next repaint of the panel.
     ''' </summary>
     Private Sub Panel1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel1.MouseMove
          _currentPos = e.Location 'catch mouse current position
     End Sub
#End Region
     ''' <summary>
     ''' Hides and then disposes the form, so it cannot be shown again and a new Emoji must be
     ''' created.
     ''' </summary>
     Private Sub Emoji_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
          Me.Hide()
          Me.Dispose(True)
     End Sub
     Private Sub Emoji_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivate
          Me.Hide()
          Me.Dispose(True)
     End Sub

End Class
