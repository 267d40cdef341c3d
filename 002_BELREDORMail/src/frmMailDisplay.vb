' Holds the part of a mail display form, based on BELREDOR.Plugin.Details and implementing
' BELREDOR.Plugin.IMailForm, that declares its controls and gives two controls a hover highlight.
' Panels, a toolbar, a web browser, save dialogs, timers, audio buttons and a context menu are all
' fields declared WithEvents, so handlers can bind to them through Handles clauses. The only
' behaviour shown swaps the icons of the save-attachment link and the reply label between a normal
' and a blue image. The swap is driven by the MouseHover and MouseLeave events of each control.
Partial Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

    ''' <summary>
    ''' Every control field is WithEvents because Handles clauses can only bind to fields declared
    ''' this way; removing the keyword breaks those handlers at compile time.
    ''' </summary>
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlcenter As System.Windows.Forms.Panel
    Friend WithEvents pnlccenter As System.Windows.Forms.Panel
    Friend WithEvents PnlhtmMail As System.Windows.Forms.Panel
    Friend WithEvents pnlhtml As System.Windows.Forms.Panel
    Friend WithEvents pnlToolBar As System.Windows.Forms.Panel
    Friend WithEvents tsMailDisplay As System.Windows.Forms.ToolStrip
    Friend WithEvents pnlDisplay As System.Windows.Forms.Panel
    Friend WithEvents pnldisl As System.Windows.Forms.Panel
    Friend WithEvents sfdAttach As System.Windows.Forms.SaveFileDialog
    Friend WithEvents imlfiles As System.Windows.Forms.ImageList
    Friend WithEvents sfdMailAttach As System.Windows.Forms.SaveFileDialog
    Friend WithEvents webrMail As System.Windows.Forms.WebBrowser
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    ''' <summary>
    ''' The timer fields are WithEvents so their Tick events can be handled through Handles clauses.
    ''' </summary>
    Friend WithEvents tmrMailFile As System.Windows.Forms.Timer
    Friend WithEvents tbrPause As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbrlbltmr As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tmraClose As System.Windows.Forms.Timer
    Friend WithEvents sfdAnnounce As System.Windows.Forms.SaveFileDialog
    Friend WithEvents pnlFileReceived As System.Windows.Forms.Panel
    Friend WithEvents pnlSFiles As System.Windows.Forms.Panel
    Friend WithEvents lnkSaveAttach As System.Windows.Forms.LinkLabel

    ''' <summary>
    ''' MouseHover fires only after the pointer has rested on the link, not on entry, so the blue
    ''' icon appears after a short delay.
    ''' </summary>
    Private Sub lnkSaveAttach_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSaveAttach.MouseHover
        lnkSaveAttach.Image = My.Resources.save3_blue
    End Sub

    ''' <summary>
    ''' Restores the normal icon. Without this pairing, the blue image set on hover would stay after
    ''' the pointer leaves.
    ''' </summary>
    Private Sub lnkSaveAttach_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSaveAttach.MouseLeave
        lnkSaveAttach.Image = My.Resources.save3
    End Sub
    ''' <summary>
    ''' The context menu and its items are WithEvents so their Click events can be handled through
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents mnuToolBar As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlDCenter As System.Windows.Forms.Panel
    Friend WithEvents PnlTopArrow As System.Windows.Forms.Panel
    Friend WithEvents lblDArrow As System.Windows.Forms.Label
    Friend WithEvents lblReply As System.Windows.Forms.Label

    ''' <summary>
    ''' Uses the same highlight pattern as the save link: hover shows the blue reply icon, and leave
    ''' restores it.
    ''' </summary>
    Private Sub lblReply_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblReply.MouseHover
        lblReply.Image = My.Resources.reply3_blue_1_
    End Sub

    ''' <summary>
    ''' Puts back the normal reply icon as soon as the pointer leaves, even if the hover image was
    ''' never shown.
    ''' </summary>
    Private Sub lblReply_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblReply.MouseLeave
        lblReply.Image = My.Resources.reply3
    End Sub
    Friend WithEvents PnlToUsers As System.Windows.Forms.Panel
    Friend WithEvents PnlccToUsers As System.Windows.Forms.Panel
    Friend WithEvents pnlrrUsers As System.Windows.Forms.Panel
    Friend WithEvents pnlccUsers As System.Windows.Forms.Panel
    Friend WithEvents lblSto As System.Windows.Forms.Label
    Friend WithEvents lblccSto As System.Windows.Forms.Label
    Friend WithEvents pnlLineFiles As System.Windows.Forms.Panel
    Friend WithEvents lblSAttach As System.Windows.Forms.Label
    Friend WithEvents pnlPlayingRow As System.Windows.Forms.Panel
    Friend WithEvents lblPlayingStatus As System.Windows.Forms.Label
    ''' <summary>
    ''' The audio buttons are WithEvents so their Click events can be bound through Handles clauses.
    ''' </summary>
    Friend WithEvents btnPrevAudio As System.Windows.Forms.Button
    Friend WithEvents btnStopAudio As System.Windows.Forms.Button
    Friend WithEvents btnNextAudio As System.Windows.Forms.Button
    Friend WithEvents btnPlayAudio As System.Windows.Forms.Button
    Friend WithEvents pnlAnnline As System.Windows.Forms.Panel
    Friend WithEvents lblViewLog As System.Windows.Forms.Label
    Friend WithEvents pnlphotocenter As System.Windows.Forms.Panel
    Friend WithEvents pnlDUsername As System.Windows.Forms.Panel
    Friend WithEvents lblSender As System.Windows.Forms.Label
    Friend WithEvents lblSenton1 As System.Windows.Forms.Label
    Friend WithEvents lblPhoto As System.Windows.Forms.Label
    Friend WithEvents lblSubjd As System.Windows.Forms.Label
    Friend WithEvents pnllsvrusers As System.Windows.Forms.Panel


End Class
