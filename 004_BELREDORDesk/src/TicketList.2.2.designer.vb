Partial Class TicketList
    Inherits System.Windows.Forms.Form

End Class
