Public Class Util
    Public Shared FileForms As New Hashtable

    Public Sub New()
    End Sub

End Class
