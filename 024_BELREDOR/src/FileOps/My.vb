' Exposes shared instances of the Microsoft.VisualBasic.Devices helpers under FileOps.My. Each one
' is created when the class is first used, so any code can reach audio, clock, computer
' information, keyboard, mouse, network and ports objects.
Namespace FileOps
    Public NotInheritable Class My
        Public Shared Audio As New Microsoft.VisualBasic.Devices.Audio()
        Public Shared Clock As New Microsoft.VisualBasic.Devices.Clock()
        Public Shared Computer As New Microsoft.VisualBasic.Devices.Computer()
        Public Shared ComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo()
        Public Shared Keyboard As New Microsoft.VisualBasic.Devices.Keyboard()
        Public Shared Mouse As New Microsoft.VisualBasic.Devices.Mouse()
        Public Shared Network As New Microsoft.VisualBasic.Devices.Network()
        Public Shared Ports As New Microsoft.VisualBasic.Devices.Ports()
        Public Shared ServerComputer As New Microsoft.VisualBasic.Devices.ServerComputer()

        ''' <summary>
        ''' The private constructor prevents instances, so callers use only the shared fields.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
