' Holds the designer-side half of the ImageEditor form, which inherits frmBorder and disposes its
' designer component container on teardown. It declares the form's controls with WithEvents: the
' picture panels and boxes, the labels used as drawing, font and edit tools, the font and
' thickness combo boxes, the file dialogs and the send and save context menus. It also declares
' the editing state that the class's methods share: the working image, the drawables being
' created, copied or selected, the crop and resize rectangles, counters and ratios, and GDI+
' drawing objects. Four public events let the host react to send, new snip, save and font-colour
' requests. Option Strict On rejects implicit narrowing and late binding throughout.
#Region "Option statements"

Option Explicit On
Option Strict On

#End Region

#Region "Imports statements"

Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.Common.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports BELREDOR.Common.API

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ImageEditor
    Inherits frmBorder

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base form's Dispose still runs if disposing the component
        ' container throws.
        Try
            ' Managed components are released only when disposing is True, which is the explicit
            ' Dispose path; the finalizer path passes False and must not touch other managed
            ' objects.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods attach to these controls through Handles clauses, and assigning a
    ''' new object to the field moves those handlers to it.
    ''' </summary>
    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents PnlPic As System.Windows.Forms.Panel
    Friend WithEvents PnlScroll As System.Windows.Forms.Panel
    Friend WithEvents PicImage As System.Windows.Forms.PictureBox
    Friend WithEvents PnlTools As System.Windows.Forms.Panel
    Friend WithEvents lblArrow As System.Windows.Forms.Label
    Friend WithEvents lblSend As BELREDOR.Common.RoundedLabel
    Friend WithEvents lblSendWithCaption As BELREDOR.Common.RoundedLabel
    Friend WithEvents lblNewSnip As System.Windows.Forms.Label
    Friend WithEvents lblPrint As System.Windows.Forms.Label
    Friend WithEvents lblSave As System.Windows.Forms.Label
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents PnlLeftTools As System.Windows.Forms.Panel
    Friend WithEvents lblLine As System.Windows.Forms.Label
    Friend WithEvents lblEllipse As System.Windows.Forms.Label
    Friend WithEvents lblStar As System.Windows.Forms.Label
    Friend WithEvents lblPointer As System.Windows.Forms.Label
    Friend WithEvents lblRectangle As System.Windows.Forms.Label
    Friend WithEvents lblResize As System.Windows.Forms.Label
    Friend WithEvents lblCrop As System.Windows.Forms.Label
    Friend WithEvents lblText As System.Windows.Forms.Label
    Friend WithEvents ofdImage As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblGrayScale As System.Windows.Forms.Label
    Friend WithEvents lblRotateClockwise As System.Windows.Forms.Label
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents lblOk As System.Windows.Forms.Label
    Friend WithEvents lblPaint As System.Windows.Forms.Label
    Friend WithEvents lblEraser As System.Windows.Forms.Label
    Friend WithEvents lblSendToBack As System.Windows.Forms.Label
    Friend WithEvents lblBringToFront As System.Windows.Forms.Label
    Friend WithEvents lblFill As System.Windows.Forms.Label
    Friend WithEvents lblDropShadow As System.Windows.Forms.Label
    Friend WithEvents lblLineColor As System.Windows.Forms.Label
    Friend WithEvents lblLineThickness As System.Windows.Forms.Label
    Friend WithEvents PnlColor As System.Windows.Forms.Panel
    Friend WithEvents PnlFont As System.Windows.Forms.Panel
    Friend WithEvents cboFontFamily As BELREDOR.Common.Roundedcombobox
    Friend WithEvents lblFontUnderline As System.Windows.Forms.Label
    Friend WithEvents lblFontItalic As System.Windows.Forms.Label
    Friend WithEvents lblFontBold As System.Windows.Forms.Label
    Friend WithEvents lblFontColor As System.Windows.Forms.Label
    Friend WithEvents cboFontSize As BELREDOR.Common.Roundedcombobox
    Friend WithEvents lblInsertPicture As System.Windows.Forms.Label
    Friend WithEvents lblUndo As System.Windows.Forms.Label
    Friend WithEvents lblRedo As System.Windows.Forms.Label
    Friend WithEvents PicTemp As System.Windows.Forms.PictureBox
    Friend WithEvents lblFreeHand As System.Windows.Forms.Label
    Friend WithEvents lblHighlighter As System.Windows.Forms.Label
    Friend WithEvents lblBubble As System.Windows.Forms.Label
    Friend WithEvents lblCounterclockwise As System.Windows.Forms.Label
    Friend WithEvents cboLineThickness As BELREDOR.Common.Roundedcombobox
    Friend WithEvents lblCounter As System.Windows.Forms.Label
    Friend WithEvents ToolTip2 As System.Windows.Forms.ToolTip
    Friend WithEvents lblTailRotate As System.Windows.Forms.Label
    Friend WithEvents TailRotationTracker As System.Windows.Forms.TrackBar
    Friend WithEvents mnuCrop As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOkCrop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCancelCrop As System.Windows.Forms.ToolStripMenuItem

    Friend WithEvents mnusend As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSendd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendWithCaption As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblSendArrow As System.Windows.Forms.Label
    Friend WithEvents pnlSendBtns As System.Windows.Forms.Panel
    Friend WithEvents lblSaveArrow As System.Windows.Forms.Label
    Friend WithEvents mnusave As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnusaveasclipboard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnusaveasfile As System.Windows.Forms.ToolStripMenuItem

#Region "Local Variable Declarations"

    ''' <summary>
    ''' Shared, so one value is seen by every ImageEditor instance and lasts for the life of the
    ''' application domain, not of a single form.
    ''' </summary>
    Public Shared IsCtrlZ As Boolean = False
    Private m_Image As Image

    Private pntStart As Point 'Line Start point
    ''' <summary>
    ''' Shared across all editor instances and Nothing until something assigns it.
    ''' </summary>
    Public Shared PLUGIN_HOST As IPluginHost

#End Region

#Region "Delegates"
    Public yy As String

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so raising these events never fails for
    ''' lack of a listener.
    ''' </summary>
    Public Event SendImage As SendImageEventHandler

    Public Event NewScreenClipper As NewScreenClipperEventHandler

    Public Event Save As SaveEventHandler

    Public Event SaveFontColor As SaveFontColorEventHandler
#End Region

#Region "Properties"
    ''' <summary>
    ''' These are plain public fields rather than properties, so assignments cannot be intercepted
    ''' and data binding will not see them.
    ''' </summary>
    Public Filepath As String
    Public FileNameImg As String
#End Region

#Region "Local Variables"

    ''' <summary>
    ''' ImageAttributes is the GDI+ object that applies a ColorMatrix when an image is drawn; the
    ''' Bitmap, ImageAttributes and Graphics here hold unmanaged resources and each should be
    ''' disposed before it is replaced.
    ''' </summary>
    Private cmPicture As System.Drawing.Imaging.ColorMatrix

    Private bmpPicture As System.Drawing.Bitmap
    Private iaPicture As System.Drawing.Imaging.ImageAttributes
    Private gfxPicture As Graphics
    Private rctPicture As Rectangle

    Private m_CopyDrawable As Drawable

    Private m_CroppedBm As Bitmap

#End Region

    Private m_NewDrawable As Drawable

#Region "ImageEditor UI operations Variable"
    Private m_NewDrawabletemp As Drawable
    Private m_selectDrawTemp As Drawable
    Private m_SelectedToolButton As String

    Private m_FirstLineThicknessImage As Integer
    Private m_FirstLineColorImage As Integer
    Private m_FirstFillColorImage As Integer

#End Region

#Region "Resize variable"
    ''' <summary>
    ''' Rectangle is a value type, so each of these starts as Rectangle.Empty (0, 0, 0, 0) rather
    ''' than Nothing.
    ''' </summary>
    Private rcLT, rcRT, rcLB, rcRB As Rectangle
    Private rcOld, rcNew As Rectangle
    Private rcOriginal As Rectangle
    Private rcBegin As Rectangle

    ''' <summary>
    ''' Both brushes hold GDI+ handles and need disposing when they are recreated.
    ''' </summary>
    Private BrushRect As SolidBrush
    Private BrushRectSmall As HatchBrush
    Private BrushColor As Color
    Private AlphaBlend As Integer
    ''' <summary>
    ''' Integer fields default to 0 until assigned.
    ''' </summary>
    Private nWd As Integer
    Private nHt As Integer
    Private nResizeRT As Integer
    Private nResizeBL As Integer
    Private nResizeLT As Integer
    Private nResizeRB As Integer
    Private nThatsIt As Integer
    Private nCropRect As Integer
    Private CropWidth As Integer

    Private imageWidth As Integer 'mouse coordinates translated as per image coordinate system
    Private imageHeight As Integer 'mouse coordinates translated as per image coordinate system
    Private HeightOffset As Integer
    ''' <summary>
    ''' These are Doubles so that a ratio such as 800 / 600 keeps its fraction, 1.333…, and Option
    ''' Strict would reject storing the Double result of / in an Integer without an explicit
    ''' conversion; until assigned each is 0.
    ''' </summary>
    Private CropAspectRatio As Double
    Private ImageAspectRatio As Double
    Private ZoomedRatio As Double
    Private ptOld As Point
    Private ptNew As Point
#End Region

    ''' <summary>
    ''' A Pen holds a GDI+ handle, so it should be disposed before it is replaced.
    ''' </summary>
    Private myPen As System.Drawing.Pen

    ''' <summary>
    ''' With no CharSet given, DllImport marshals strings as ANSI and binds to the A entry point of
    ''' user32; the call returns a cursor handle, or IntPtr.Zero if the file cannot be loaded.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="LoadCursorFromFile")> _
        Private Shared Function LoadCursorFromFile(ByVal fileName As String) As IntPtr

    End Function
    Private _chatkey As String
    Private Selectedlabel As System.Windows.Forms.Label

    Private _parentName As String

    Private _reseatingFontFamily As Boolean
    Private _reseatingFontSize As Boolean

    ' From ImageEditor.5.vb, which is left out of the build.
    Public UserNote As String
    ''' <summary>
    ''' Starts False until the class records an edit.
    ''' </summary>
    Private _hasUnsavedChanges As Boolean
    Private ResizeWidth As Integer
    Private ResizeHeight As Integer
End Class
