''' <summary>
''' The perpetual key validator ("OUMS" keys), missing from the first commit with its algorithm and hidden data.
''' Without them it refuses exactly as the new trial validator does (see OMNewTrialKeyValidation).
''' </summary>
Public Class OMNewPerpetualKeyValidation
    Inherits OMNewTrialKeyValidation

    Public Sub New(pCompanyName As String)
        MyBase.New(pCompanyName)
    End Sub
End Class
