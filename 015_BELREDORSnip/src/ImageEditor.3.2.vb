' Turns mouse presses on the picture box into drawing, selecting, erasing or cropping, chosen by
' the tool name in m_SelectedToolButton. It also places, shows and hides the inline text editor
' owned by text-box and bubble drawables. The methods share the drawable collection m_Picture and
' its SelectedDrawable, the shape being created (m_NewDrawable), the previous selection
' (m_selectDrawTemp), the MiscGraphics flags and the crop fields. A press creates a zero-size
' drawable at the click and attaches NewDrawable_MouseMove/MouseUp to grow and finish it, while a
' right click discards it again. Every method catches its own exceptions and only logs them.
Partial Public Class ImageEditor
	Inherits frmBorder

#Region "**** vars"

#End Region

''' <summary>
''' Left clicks run in two stages: first decide whether the click belongs to the current selection
''' and should be left alone, then act on the chosen tool.
''' </summary>
Private Sub picImage_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PicImage.MouseDown
Try
	MiscGraphics.Hmousedown = True
	' A right click cancels a shape still being drawn: it leaves the picture and stops receiving
	' move/up events, so the next left click starts fresh.
	If e.Button = MouseButtons.Right Then
		If m_NewDrawable IsNot Nothing Then
			m_Picture.Remove(m_NewDrawable)

			m_NewDrawable = Nothing

			RemoveHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
			RemoveHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			PicImage.Invalidate()
		End If
	Else

		' With the pointer tool and a selection in resize mode, a click inside the same selection
		' returns early so the already attached NewDrawable_MouseDown handles the resize or move
		' instead of re-running selection.
		If m_SelectedToolButton = "Pointer" Then
			If m_Picture IsNot Nothing Then
				If (m_Picture.SelectedDrawable IsNot Nothing) AndAlso MiscGraphics.resizee = True Then
					m_selectDrawTemp = m_Picture.SelectedDrawable

					' SelectObjectAt replaces the selection, so the old one is kept in
					' m_selectDrawTemp and restored when the click hits nothing.
					m_Picture.SelectObjectAt(e.X, e.Y)

					If (m_Picture.SelectedDrawable Is Nothing) Then
						m_Picture.SelectedDrawable = m_selectDrawTemp
					End If

					If m_Picture.SelectedDrawable.Equals(m_selectDrawTemp) AndAlso MiscGraphics.Resizeall = True AndAlso m_Picture.SelectedDrawable.IsAt(e.X, e.Y) Then
						Exit Sub
					End If
				End If
			End If
		Else
			' With a drawing tool active, a click on the resizable selection returns early; a
			' click elsewhere deselects it, except for text boxes and bubbles, which stay selected
			' so HideTextBox can later close their editor.
			If (m_Picture.SelectedDrawable IsNot Nothing) AndAlso MiscGraphics.resizee = True Then
				m_selectDrawTemp = m_Picture.SelectedDrawable

				If Not m_Picture.SelectedDrawable.IsAt(e.X, e.Y) OrElse Not MiscGraphics.resizee = True Then
					If Not (TypeOf m_selectDrawTemp Is DrawableTextBox) AndAlso Not (TypeOf m_selectDrawTemp Is DrawableBubble) Then
						m_Picture.SelectedDrawable = Nothing
					End If
				Else
					Exit Sub
				End If
			End If
		End If

		Select Case m_SelectedToolButton
			Case "Eraser"
				' Closing any open editor and clearing the resize and drag flags first keeps a
				' half-edited text drawable from staying selected after the eraser runs.
				HideTextBox()

				MiscGraphics.resizee = False
				MiscGraphics.Dragstart = False

				If m_Picture Is Nothing Then Exit Sub
				m_Picture.SelectObjectAt(e.X, e.Y)

				' A miss falls through to the final repaint; a hit deletes the drawing and returns
				' without it.
				If m_Picture.SelectedDrawable Is Nothing Then
					Exit Select
				Else
					DeleteDrawing()
					Exit Sub
				End If

			Case "Pointer"
				' The tail-rotation controls are hidden on every pointer click and shown again
				' only when the hit drawable is a bubble.
				TailRotationTracker.Visible = False
				lblTailRotate.Visible = False

				HideTextBox()

				MiscGraphics.resizee = False
				MiscGraphics.Dragstart = False

				If m_Picture Is Nothing Then Exit Sub
				m_Picture.SelectObjectAt(e.X, e.Y)

				If Not m_Picture.SelectedDrawable Is Nothing Then
					' The handler attached here is not called for the event already being raised,
					' so NewDrawable_MouseDown is called directly for this first press.
					AddHandler PicImage.MouseDown, AddressOf Me.NewDrawable_MouseDown
					AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
					AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

					If m_Picture.SelectedDrawable.bubble = True Then
						TailRotationTracker.Visible = True
						lblTailRotate.Visible = True
					End If
					MiscGraphics.resizee = True
					NewDrawable_MouseDown(sender, e)
				Else
					' Clicking empty space with the pointer detaches all three drag handlers, so
					' moving the mouse afterwards changes nothing.
					RemoveHandler PicImage.MouseDown, AddressOf Me.NewDrawable_MouseDown
					RemoveHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
					RemoveHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp
				End If
			Case "Text"
				' Restoring the earlier selection before HideTextBox lets it close that drawable's
				' editor, and remove the drawable if its text is blank.
				If Not m_selectDrawTemp Is Nothing AndAlso m_Picture.SelectedDrawable Is Nothing Then
					m_Picture.SelectedDrawable = m_selectDrawTemp
				End If

				HideTextBox()

				m_selectDrawTemp = Nothing
				m_Picture.SelectedDrawable = Nothing
				' Start and end corners both begin at the click point; the attached move handler
				' stretches the box until the button is released.
				m_NewDrawable = New DrawableTextBox(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, PicImage, PnlFont, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "FreeHand"
				m_NewDrawable = New DrawableFreeHand(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Line"
				m_NewDrawable = New DrawableLine(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Arrow"
				m_NewDrawable = New DrawableArrow(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Rectangle"
				m_NewDrawable = New DrawableRectangle(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Counter"
				' The label is the next counter number: with two entries in counterlist the new
				' counter shows "3".
				m_NewDrawable = New DrawableCounter(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y, CStr(counterlist.Count + 1), "Segoe UI", 10, False, False, False, Color.Black)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Bubble"
				' Unlike the text tool, the earlier selection is restored even when something is
				' still selected, so HideTextBox acts on the previously edited drawable.
				If Not m_selectDrawTemp Is Nothing Then
					m_Picture.SelectedDrawable = m_selectDrawTemp
				End If

				HideTextBox()
				m_selectDrawTemp = Nothing
				m_Picture.SelectedDrawable = Nothing
				m_NewDrawable = New DrawableBubble(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, PicImage, PnlFont, MiscGraphics.m_CurrentLineWidth,
			e.X, e.Y, e.X, e.Y, "", "Segoe UI", 10, False, False, False, Color.Black)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Highlighter"
				m_NewDrawable = New DrawableHighlighter(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp
			Case "Ellipse"
				m_NewDrawable = New DrawableEllipse(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Star"
				m_NewDrawable = New DrawableStar(MiscGraphics.m_CurrentForeColor, MiscGraphics.m_CurrentFillColor, MiscGraphics.m_CurrentLineWidth, e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp
			Case "Image"
				' Only the image tool pushes an undo state before it adds its drawable.
				AddUndoStack()
				m_NewDrawable = New DrawableImage(e.X, e.Y, e.X, e.Y)
				m_Picture.Add(m_NewDrawable)

				AddHandler PicImage.MouseMove, AddressOf Me.NewDrawable_MouseMove
				AddHandler PicImage.MouseUp, AddressOf Me.NewDrawable_MouseUp

			Case "Crop"
				' Only the left button crops. A zero-width crop rectangle means no crop is in
				' progress, so the press records the anchor point and an empty rectangle and
				' returns.
				If e.Button <> MouseButtons.Left Then Exit Sub
				If croprect.Width = 0 Then
					MiscGraphics.newcrop = True

					pntStart = e.Location
					croprect = New Rectangle(e.Location, New Size(0, 0))

					PicImage.Invalidate()
					Exit Sub
				Else
					Dim newpoint As New Point(e.X, e.Y)
					Dim resizeoper As Boolean = False
					' An existing crop is hit-tested against its four corner handles before its
					' body, so a point inside both a handle and the rectangle resizes rather than
					' moves; exactly one nResize flag is set to 1.
					MiscGraphics.rectn = croprect
					If (rcLT.Contains(newpoint)) Then
						nResizeLT = 1
						nResizeRB = 0
						nResizeBL = 0
						nResizeRT = 0
						resizeoper = True
					ElseIf (rcRT.Contains(newpoint)) Then
						nResizeRT = 1
						nResizeRB = 0
						nResizeBL = 0
						nResizeLT = 0
						resizeoper = True
					ElseIf (rcLB.Contains(newpoint)) Then
						nResizeBL = 1
						nResizeRB = 0
						nResizeRT = 0
						nResizeLT = 0
						resizeoper = True
					ElseIf (rcRB.Contains(newpoint)) Then
						nResizeRB = 1
						nResizeBL = 0
						nResizeRT = 0
						nResizeLT = 0
						resizeoper = True
					ElseIf (croprect.Contains(newpoint)) Then
						nResizeRB = 0
						nResizeBL = 0
						nResizeRT = 0
						nResizeLT = 0
						' A press inside the body but on no handle marks a move and stores ptOld
						' as the origin for later offsets.
						MiscGraphics.nrect = 1
						ptOld = newpoint
						resizeoper = True
					End If

           ' A press outside the crop rectangle and all its handles abandons the crop.
           If resizeoper = False Then
             CancelCrop()
           End If
           MyBase.OnMouseDown(e)
				End If
		End Select
		' Early exits above skip this repaint; every path that reaches the end of the Select
		' repaints once here.
		PicImage.Invalidate()
	End If
Catch ex As Exception
	DebugLog.Write(ex)
End Try
End Sub

''' <summary>
''' Refits the editor of the selected text box or bubble to the drawable's current bounds while
''' layout is suspended.
''' </summary>
Private Sub ResizeTextbox()
Dim ad As Integer
Try
	PicImage.SuspendLayout()

	If m_Picture.SelectedDrawable IsNot Nothing Then
		' CInt(True) is -1 in Visual Basic, so bubbles compare against an editor one pixel larger
		' than plain text boxes, which use 0.
		If m_Picture.SelectedDrawable.bubble = True Then ad = CInt(True)

		' Drawables narrower than 65 pixels are deselected instead of being given a cramped
		' editor.
		If m_Picture.SelectedDrawable.GetBounds.Width < 65 Then
			m_Picture.SelectedDrawable = Nothing
			Exit Try
		End If

		' Bounds within 5 pixels of the picture's right or bottom edge leave the editor unchanged.
		If m_Picture.SelectedDrawable.GetBounds.X + m_Picture.SelectedDrawable.GetBounds.Width >= PicImage.Width - 5 Then Exit Try
		If m_Picture.SelectedDrawable.GetBounds.Y + m_Picture.SelectedDrawable.GetBounds.Height >= PicImage.Height - 5 Then Exit Try

		' The refit runs when the bounds have grown past the editor or shrunk close to it. A
		' bubble at (10,20) sized 100x50 gets its editor at (15,25) sized 92x42; a text box gets a
		' 3-pixel inset and 97x47.
		If m_Picture.SelectedDrawable.GetBounds.Width > m_Picture.SelectedDrawable._textbox.Width + ad OrElse
			m_Picture.SelectedDrawable.GetBounds.Height > m_Picture.SelectedDrawable._textbox.Height + ad OrElse
			m_Picture.SelectedDrawable.GetBounds.Width - 8 < m_Picture.SelectedDrawable._textbox.Width OrElse
			m_Picture.SelectedDrawable.GetBounds.Height - ad < m_Picture.SelectedDrawable._textbox.Height Then

			If m_Picture.SelectedDrawable.bubble = True Then
				m_Picture.SelectedDrawable._textbox.Location = New Point(m_Picture.SelectedDrawable.GetBounds.X + 5, m_Picture.SelectedDrawable.GetBounds.Y + 5)
				m_Picture.SelectedDrawable._textbox.Width = m_Picture.SelectedDrawable.GetBounds.Width - 8
				m_Picture.SelectedDrawable._textbox.Height = m_Picture.SelectedDrawable.GetBounds.Height - 8
			Else
				m_Picture.SelectedDrawable._textbox.Location = New Point(m_Picture.SelectedDrawable.GetBounds.X + 3, m_Picture.SelectedDrawable.GetBounds.Y + 3)
				m_Picture.SelectedDrawable._textbox.Width = m_Picture.SelectedDrawable.GetBounds.Width - 3
				m_Picture.SelectedDrawable._textbox.Height = m_Picture.SelectedDrawable.GetBounds.Height - 3
			End If
		End If
	End If
	PicImage.ResumeLayout()
Catch ex As Exception
	DebugLog.Write(ex)
Finally
	' Finally also runs after Exit Try and after exceptions, so layout is always resumed.
	PicImage.ResumeLayout()
End Try
End Sub


''' <summary>
''' Places and focuses the editor either on the selected drawable or, when nothing is selected, on
''' m_NewDrawable, which must then be set.
''' </summary>
Private Sub ShowTextBox()
Try
	If Not m_Picture.SelectedDrawable Is Nothing Then
		PnlFont.Visible = True

		Dim bubbletool As Boolean = m_Picture.SelectedDrawable.bubble
		TailRotationTracker.Visible = bubbletool
		lblTailRotate.Visible = bubbletool
		m_Picture.SelectedDrawable._textbox.Location = New Point(m_Picture.SelectedDrawable.GetBounds.X + 1, m_Picture.SelectedDrawable.GetBounds.Y + 1)

		' A selected drawable narrower than 65 pixels is removed from the picture rather than
		' edited.
		If m_Picture.SelectedDrawable.GetBounds.Width < 65 Then
			m_Picture.Remove(m_Picture.SelectedDrawable)
			m_Picture.SelectedDrawable = Nothing
			Exit Sub
		End If

		If bubbletool Then
			m_Picture.SelectedDrawable._textbox.Location = New Point(m_Picture.SelectedDrawable.GetBounds.X + 5, m_Picture.SelectedDrawable.GetBounds.Y + 5)
			m_Picture.SelectedDrawable._textbox.Width = m_Picture.SelectedDrawable.GetBounds.Width - 8
			m_Picture.SelectedDrawable._textbox.Height = m_Picture.SelectedDrawable.GetBounds.Height - 8
		Else
			m_Picture.SelectedDrawable._textbox.Width = m_Picture.SelectedDrawable.GetBounds.Width - 13
			' Flat text boxes 25 pixels tall or less get a fixed 61-pixel editor height; taller
			' ones fill their bounds less 5.
			If m_Picture.SelectedDrawable.GetBounds.Height <= 25 Then
				m_Picture.SelectedDrawable._textbox.Height = 61
			Else
				m_Picture.SelectedDrawable._textbox.Height = m_Picture.SelectedDrawable.GetBounds.Height - 5
			End If
		End If

		m_Picture.SelectedDrawable._textbox.Visible = True
		m_Picture.SelectedDrawable.hideborder = False
		' The editor becomes a child of the picture box, so it draws over the image and receives
		' typing once focused.
		PicImage.Controls.Add(m_Picture.SelectedDrawable._textbox)
		m_Picture.SelectedDrawable._textbox.Focus()
	Else
		PnlFont.Visible = True

		m_NewDrawable._textbox.Location = New Point(m_NewDrawable.GetBounds.X + 1, m_NewDrawable.GetBounds.Y + 1)
		' A new text area under 65x30 is enlarged: X1/Y1 go back to the bounds origin and the far
		' corner moves by (70,30), so a plain click at (40,50) that leaves X2/Y2 there ends them
		' at (110,80).
		If (m_NewDrawable.GetBounds.Width < 65) OrElse (m_NewDrawable.GetBounds.Height < 30) Then
			m_NewDrawable.X1 = m_NewDrawable._textbox.Location.X - 1
			m_NewDrawable.Y1 = m_NewDrawable._textbox.Location.Y - 1
			m_NewDrawable.X2 = m_NewDrawable.X2 + 70
			m_NewDrawable.Y2 = m_NewDrawable.Y2 + 30
			PicImage.Invalidate()
		End If

		' This branch tells bubbles apart by the active tool name rather than by the drawable's
		' bubble flag.
		If m_SelectedToolButton = "Bubble" Then
			m_NewDrawable._textbox.Location = New Point(m_NewDrawable.GetBounds.X + 5, m_NewDrawable.GetBounds.Y + 5)
			m_NewDrawable._textbox.Width = m_NewDrawable.GetBounds.Width - 8
			m_NewDrawable._textbox.Height = m_NewDrawable.GetBounds.Height - 8
		Else
			m_NewDrawable._textbox.Width = m_NewDrawable.GetBounds.Width - 13
			m_NewDrawable._textbox.Height = m_NewDrawable.GetBounds.Height - 5
		End If

		m_NewDrawable._textbox.Visible = True
		m_NewDrawable.hideborder = False
		PicImage.Controls.Add(m_NewDrawable._textbox)
		m_NewDrawable._textbox.Focus()
	End If
Catch ex As Exception
	DebugLog.Write(ex)
End Try
End Sub

''' <summary>
''' Closes the open editor of the selected, new and earlier-selected text drawables in that order,
''' removing any whose text is blank, then repaints.
''' </summary>
Private Sub HideTextBox()
Try
	If Not m_Picture.SelectedDrawable Is Nothing Then
		' Only text boxes and bubbles own an editor; for other drawables this block does nothing.
		If TypeOf m_Picture.SelectedDrawable Is DrawableTextBox OrElse TypeOf m_Picture.SelectedDrawable Is DrawableBubble Then
			If m_Picture.SelectedDrawable._textbox.Focused OrElse m_Picture.SelectedDrawable._textbox.Visible = True Then
				m_Picture.SelectedDrawable._textbox.Visible = False
				PicImage.Controls.Remove(m_Picture.SelectedDrawable._textbox)
				' For the selected drawable only, a bubble with blank text keeps its shape; the
				' two later blocks remove either kind when blank.
				If m_Picture.SelectedDrawable.bubble = False AndAlso m_Picture.SelectedDrawable._textbox.Text.Trim.Equals("") Then
					m_Picture.Remove(m_Picture.SelectedDrawable)
				End If
				m_Picture.SelectedDrawable.hideborder = True
				m_Picture.SelectedDrawable = Nothing
			End If
		End If
	End If
Catch ex As Exception
	DebugLog.Write(ex)
End Try
' A separate Try lets the new and earlier drawables still be closed even if the block for the
' selection failed.
Try
	If Not m_NewDrawable Is Nothing Then
		If TypeOf m_NewDrawable Is DrawableTextBox OrElse TypeOf m_NewDrawable Is DrawableBubble Then
			If m_NewDrawable._textbox.Focused OrElse m_NewDrawable._textbox.Visible = True Then
				m_NewDrawable._textbox.Visible = False
				PicImage.Controls.Remove(m_NewDrawable._textbox)
				If m_NewDrawable._textbox.Text.Trim.Equals("") Then
					m_Picture.Remove(m_NewDrawable)
				End If
				m_NewDrawable.hideborder = True
				m_NewDrawable = Nothing
			End If
		End If
	End If


	If Not m_selectDrawTemp Is Nothing Then
		If TypeOf m_selectDrawTemp Is DrawableTextBox OrElse TypeOf m_selectDrawTemp Is DrawableBubble Then
			If m_selectDrawTemp._textbox.Focused OrElse m_selectDrawTemp._textbox.Visible = True Then
				m_selectDrawTemp._textbox.Visible = False
				PicImage.Controls.Remove(m_selectDrawTemp._textbox)
				If m_selectDrawTemp._textbox.Text.Trim.Equals("") Then
					m_Picture.Remove(m_selectDrawTemp)
				End If
				m_selectDrawTemp.hideborder = True
				m_selectDrawTemp = Nothing
			End If
		End If
	End If

	' Repainting redraws the drawables now that their borders are hidden and any blank ones are
	' gone.
	PicImage.Invalidate()
Catch ex As Exception
	DebugLog.Write(ex)
End Try
End Sub

''' <summary>
''' Reacts only while the left button is held: calls AdjustResizeRects, then repaints the picture
''' box.
''' </summary>
Private Sub DrawDragRect(ByVal e As MouseEventArgs)
Try
	If e.Button = Windows.Forms.MouseButtons.Left Then
		AdjustResizeRects()

		PicImage.Invalidate()
	End If
Catch ex As Exception
	DebugLog.Write(ex)
End Try
End Sub


End Class
