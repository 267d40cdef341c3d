Public Class ToolStripSystemRendererEx
    Inherits System.Windows.Forms.ToolStripSystemRenderer
    <DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        If (container IsNot Nothing) AndAlso TypeOf CObj(Me) Is System.ComponentModel.IComponent Then
            container.Add(DirectCast(CObj(Me), System.ComponentModel.IComponent))
        End If

    End Sub

    <DebuggerNonUserCode()>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private components As System.ComponentModel.IContainer

    'Required by the Windows Form Designer
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Left empty so no border is drawn around the tool strip. All other painting is inherited from
    ''' the system renderer.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)

    End Sub
End Class
