''' <summary>The panel that holds the due reminder rows (ReminderNotification.pnlMain); the designer adds it to its components.</summary>
Public Class CustomPanel
    Inherits Panel

    Public Sub New(container As System.ComponentModel.IContainer)
        MyBase.New()
        container.Add(Me)
    End Sub
End Class
