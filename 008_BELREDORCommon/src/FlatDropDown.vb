''' <summary> The Roundedcombobox with square corners. </summary>
Public Class FlatDropDown
    Inherits Roundedcombobox

    Protected Overrides ReadOnly Property Radius As Integer
        Get
            Return 0
        End Get
    End Property

End Class
