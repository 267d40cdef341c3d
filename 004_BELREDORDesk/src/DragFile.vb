#Region " Imports "

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports BELREDOR.Common.Func

#End Region

Public Class DragFile : Inherits UserControl

	''' <summary>
	''' Occurs when file closed.
	''' </summary>
	Event CloseFile(dFile As DragFile)

	''' <summary> 檔案是否來自 Server </summary>
	Public IsServerFile As Boolean

	''' <summary> 顯示的檔案名稱 </summary>
	Public DisplayFileName As String

	''' <summary>
	''' Assigns the file path for display.
	''' </summary>
	''' <param name="filePath">Specifies the file path.</param>
	Public Sub AssignFile(filePath As String)
		Try
			lblName.Tag = filePath
			lblName.Text = Path.GetFileName(filePath)

			' Set DisplayFileName before calling AssignFile so it replaces the name taken from
			' the path; the full path stays in lblName.Tag.
			If (Not String.IsNullOrEmpty(DisplayFileName)) Then
				lblName.Text = DisplayFileName
			End If

			Dim realPath = filePath
			Dim validateExt As Boolean = DeskActions.IsValidImageExtension(filePath)
			Dim iconUrl = DeskModule.PLUGIN_HOST.GetExtensionImgUrl(filePath)

			' Server files skip the local checks. For local files, a failed URI conversion
			' keeps the given path, and a file that does not exist falls back to the type
			' icon.
			If (Not IsServerFile) Then
				Try
					realPath = ConvertFileUriToLocalPath(filePath)
				Catch ex As Exception
				End Try

				If (Not File.Exists(realPath)) Then
					validateExt = False
				End If
			End If

			' Non-image extensions and missing local files show the extension icon URL instead
			' of a thumbnail.
			If (Not validateExt) Then
				realPath = iconUrl
			End If

			picFile.Visible = True
			picFile.ImageLocation = realPath
			picFile.SizeMode = PictureBoxSizeMode.Zoom
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Raise the CloseFile event when the close button is clicked.
	''' </summary>
	Private Sub picClose_Click(sender As Object, e As EventArgs) Handles picClose.Click
		' The tile is not removed or disposed here; the event handler does that.
		RaiseEvent CloseFile(Me)
	End Sub


End Class
