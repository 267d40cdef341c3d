' Declares the designer half of a partial plugin form: control and menu fields declared
' WithEvents, so that handler methods can bind to them with Handles clauses, plus plain fields for
' state the form's methods share, such as date ranges, an HTML document reference, an iCalendar
' object and colors and fonts for a day view. The only logic here is Dispose, which releases the
' designer component container before handing disposal on to the base class.
Imports System.ComponentModel
Imports OM.ProjectMgmt.Lib
Imports OM.ProjectMgmt.Win.frmProjectList
Imports System.ServiceModel
Imports OM.ProjectMgmt.Win
Imports DDay.iCal
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Drawing.Drawing2D

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReminder
    Inherits BELREDOR.Plugin.List

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control to one detaches every
    ''' Handles-bound handler from the old control and attaches it to the new one, so replace
    ''' controls through the field rather than beside it.
    ''' </summary>
    Friend WithEvents dgvReminder As System.Windows.Forms.DataGridView
    Friend WithEvents pnlTopReminder As System.Windows.Forms.Panel
    Friend WithEvents lblDeleteReminder As System.Windows.Forms.Label
    Friend WithEvents lblAddReminder As System.Windows.Forms.Label
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents mnuReminder As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDeleteReminder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditEventSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRefreshReminder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblReminder1 As System.Windows.Forms.Label
    Friend WithEvents clmHour As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmMinutes As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblHideScrollbar As System.Windows.Forms.Label
    Friend WithEvents lblSyncStatus As BELREDOR.Common.StatusLabel
    Friend WithEvents mnuSyncReminder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuNewEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDuplicateEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents webWeekCalendar As BELREDOR.Common.WebBrowserEx
    Friend WithEvents lblProjectName As BELREDOR.Common.PillDropDownLabel
    Friend WithEvents mnuCalendarView As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuOpenEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblView As System.Windows.Forms.Label
    Friend WithEvents mnuProject As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuFilterTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterMeeting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterReminder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterLeave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssRefresh As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddNew As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuMeetingNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLeaveNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReminderNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDiscussEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterTimeOff As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTimeOffNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTaskNew As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Public fields are readable and writable by any code holding the form, so their values can
    ''' change outside this class's own methods.
    ''' </summary>
    Public CurrentRowIndex As Integer
    Public OMDB As BELREDOR.OMDB.OMRepository
    ''' <summary>
    ''' Like every Date field here, this holds #1/1/0001# (Date.MinValue) until it is assigned, so a
    ''' check for "not yet set" has to compare against that value rather than Nothing.
    ''' </summary>
    Private _dcDate As Date
    Private _parentPluginKey As Keys
    Private _parentPluginKeyTime As Date


    Private _disabledColor As Color
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handler can touch controls
    ''' without marshalling, but a slow handler blocks painting and input.
    ''' </summary>
    Private _scrollbarTimer As System.Windows.Forms.Timer
    Private _slimScrollDay As BELREDOR.Common.SlimGridScrollBar


    Private _wcStartDate As Date
    Private _wcEndDate As Date
    ''' <summary>
    ''' This is the COM interface of the browser's document and stays Nothing until it is assigned.
    ''' </summary>
    Private _htmlDocument As mshtml.IHTMLDocument2
    Private _activeElement As HtmlElement
    Private _iCalendar As iCalendar
    Private _taskStatusList As List(Of OTTaskStatusArgs)

    Public TaskKey As String
    Public TaskMode As String

    Private _calendarViewType As String

    Private CalendarSettings As BELREDOR.Plugin.CalendarSettings

    ''' <summary>
    ''' Boolean fields start False, so no load counts as pending until code sets this.
    ''' </summary>
    Private _loadPending As Boolean

    ' ── Day View theme ──────────────────────────────────────────────
    Private _dvGutterBg As System.Drawing.Color
    ''' <summary>
    ''' Color is a structure whose default is Color.Empty, so each of these theme colors draws as
    ''' transparent or empty until it is given a value.
    ''' </summary>
    Private _dvLaneBg As System.Drawing.Color
    Private _dvAheadBg As System.Drawing.Color      ' future hours
    Private _dvDivider As System.Drawing.Color      ' line between hour rows
    Private _dvCaptionLine As System.Drawing.Color
    Private _dvCaptionFore As System.Drawing.Color
    Private _dvCaptionPastFore As System.Drawing.Color
    Private _dvMinuteFore As System.Drawing.Color
    Private _dvMinutePastFore As System.Drawing.Color
    Private _dvExactFore As System.Drawing.Color
    Private _dvSelRing As System.Drawing.Color
    Private _dvNowFore As System.Drawing.Color
    ''' <summary>
    ''' Font fields default to Nothing, so drawing code that uses them before they are assigned
    ''' would fail.
    ''' </summary>
    Private _dvCaptionFont As System.Drawing.Font
    Private _dvMinuteFont As System.Drawing.Font
    Private Const DV_TEXT_PAD As Integer = 4   ' left/top text inset inside bar
    ''' <summary>
    ''' With the 4-pixel top inset, a 20-pixel bar leaves 16 pixels below it, which is more than the
    ''' 14-pixel icon size.
    ''' </summary>
    Private Const DV_CHIP_MAX_H As Integer = 20   ' bar height
    Private Const DV_ICON As Integer = 14   ' small icon size (px)
    ''' <summary>
    ''' This second UI-thread timer is separate from the scrollbar timer, so each can be started and
    ''' stopped on its own.
    ''' </summary>
    Private _dvClockTimer As System.Windows.Forms.Timer

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base class still disposes even if disposing the component
        ' container throws.
        Try
            ' When disposing is False the call comes from finalization, where other managed
            ' objects may already be gone, so only the explicit Dispose path touches the
            ' container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
