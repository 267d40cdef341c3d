''' <summary>
''' The attachment lists of the mail forms (lsvAttach, lsvFiles): a ListView whose vertical scrolling
''' the display form switches together with Scrollable (frmMailDisplay.ResizeFileReceivedPanel).
''' </summary>
Public Class ListViewEx
    Inherits ListView

    Public Property AllowVerticalScroll As Boolean = True
End Class
