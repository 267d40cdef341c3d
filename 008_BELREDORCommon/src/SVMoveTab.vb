' A user control that shows a double-arrow label which raises GoToNextTab when clicked while more
' tabs exist, plus a centred badge with the count of new tabs. The two property setters drive the
' visuals. ContainsMoreTab switches between a full and a half-opacity arrow and cursor.
' NewTabCount updates the badge text, the orange background, the position and the visibility. The
' click, hover and leave handlers read the same two fields, so the hover highlight never replaces
' the orange badge colour. The constructor and setters return early at design time.
Imports System.ComponentModel

Public Class SVMoveTab
    Dim labelToolTip As New ToolTip
#Region "Constructor"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        If IsDesignTime() Then Return

        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(Me.pnlContainer)

        SetBgColor()
    End Sub

    Private Shared Function IsDesignTime() As Boolean
        Return LicenseManager.UsageMode = LicenseUsageMode.Designtime
    End Function
#End Region

#Region "Property"
    <CategoryAttribute("Appearance")>
    Public Property ContainsMoreTab As Boolean
        Get
            Return _containsMoreTab
        End Get
        Set(value As Boolean)
            _containsMoreTab = value
            If IsDesignTime() Then Return

            SetDoubleArrowImage()
        End Set
    End Property
    ''' <summary>
    ''' Backing field for ContainsMoreTab; the click and hover handlers read it directly.
    ''' </summary>
    Dim _containsMoreTab As Boolean

    <CategoryAttribute("Behavior")>
    Public Property NewTabCount As Integer
        Get
            Return _newTabCount
        End Get
        Set(value As Integer)
            _newTabCount = value
            If IsDesignTime() Then Return

            ' Any failure in these badge updates is swallowed without logging, unlike the other
            ' methods here.
            Try
                ' The Integer is implicitly converted to a String for the label.
                lblNewTabCount.Text = value
                SetNotificationBgColor()
                SetCountLocation()
                ' The badge is visible only for positive counts; zero or a negative count hides
                ' it.
                tlpTabCount.Visible = (value > 0)
            Catch
            End Try
        End Set
    End Property
    Dim _newTabCount As Integer
#End Region

#Region "Function"
    Private Sub SetDoubleArrowImage()
        Try
            Dim bgImage As Image = IIf(IS_DARK_THEME, My.Resources.double_arrow_18w, My.Resources.double_arrow_18b)
            If _containsMoreTab Then
                lblDoubleArrow.Image = bgImage
                lblDoubleArrow.Cursor = Cursors.Hand
            Else
                ' Half opacity and the No cursor show that clicking will do nothing.
                lblDoubleArrow.Image = ChangeOpacity(bgImage, 0.5F)
                lblDoubleArrow.Cursor = Cursors.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetNotificationBgColor()
        Try
            If _newTabCount > 0 Then
                ' Orange marks pending new tabs; the mouse-leave handler keeps this colour while
                ' the count is positive.
                lblDoubleArrow.BackColor = ToColor("#FF6C00")
            Else
                lblDoubleArrow.BackColor = Color.Transparent
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetToolTip(str As String)
        Try
            ' The old ToolTip is disposed before a new one is made, so only the latest text stays
            ' attached to the arrow label.
            labelToolTip.Dispose()
            labelToolTip = New ToolTip
            labelToolTip.SetToolTip(lblDoubleArrow, str)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetBgColor()
        Try
            Me.BackColor = TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 2)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetCountLocation()
        Try
            ' Centres the badge on the control, one pixel up and left. For a 100x40 control and a
            ' 20x14 label: x = 50 - 10 - 1 = 39 and y = 20 - 7 - 1 = 12. Odd sizes give Double
            ' halves, which are rounded to Integer when converted for Point.
            tlpTabCount.Location = New Point((Me.Width() / 2) - (lblNewTabCount.Width() / 2) - 1, (Me.Height() / 2) - (lblNewTabCount.Height() / 2) - 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RaiseGoToNextTab()
        Try
            RaiseEvent GoToNextTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblDoubleArrow_Click(sender As Object, e As EventArgs) _
    Handles lblDoubleArrow.Click, lblNewTabCount.Click
        Try
            ' Clicks on either label do nothing when there are no more tabs.
            If Not _containsMoreTab Then Return

            RaiseGoToNextTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblDoubleArrow_MouseHover(sender As Object, e As EventArgs) _
    Handles lblDoubleArrow.MouseHover, lblNewTabCount.MouseHover
        Try
            ' No highlight when there are no more tabs, or while the badge colour owns the
            ' background.
            If Not _containsMoreTab OrElse _newTabCount > 0 Then Return

            lblDoubleArrow.BackColor = ToColor("#007bff")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblDoubleArrow_MouseLeave(sender As Object, e As EventArgs) _
    Handles lblDoubleArrow.MouseLeave, lblNewTabCount.MouseLeave
        Try
            If _newTabCount > 0 Then Return

            lblDoubleArrow.BackColor = Color.Transparent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Custom Event"
    ''' <summary>
    ''' Raised only when the arrow or the count label is clicked while ContainsMoreTab is True.
    ''' </summary>
    Public Event GoToNextTab()
#End Region
End Class
