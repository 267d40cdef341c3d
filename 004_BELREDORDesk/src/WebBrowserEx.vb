' Web browser control that, when built, switches on double buffering, user painting, redraw on
' resize and support for a transparent back color.
#Region " Using "

Imports System.Windows.Forms

#End Region

Public Class WebBrowserEx
	Inherits Windows.Forms.WebBrowser

	''' <summary>
	''' Constructor
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
	End Sub

End Class
