Partial Public Class ImproveReplyForm

    Private pnlTop As Panel
    Private lblTitle As Label
    Private lblClose As Label
    Private pnlStatus As Panel
    Private lblStatus As Label
    Private lblStop As Label
    Private _tip As ToolTip

    Private pnlImproved As Panel
    Private lblImproved As Label
    Private txtImproved As TextBox

    Private pnlOriginal As Panel
    Private lblOriginal As Label
    Private txtOriginal As TextBox

    Private pnlButtons As Panel
    Private btnSendImproved As Button
    Private btnSendMine As Button
    Private btnCancel As Button

End Class
