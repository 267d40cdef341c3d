Option Strict Off

Imports BELREDOR.Common
Imports BELREDOR.Common.Utilities
Imports BELREDOR.Common.ImageManager
Imports System.Drawing.Drawing2D
Imports BELREDOR.Snip.ImageOperations

Partial Public Class ImageEditor
    Inherits frmBorder

#Region " P U B L I C   C L A S S   M E M B E R S "

#End Region

#Region " P R I V A T E   M E T H O D S "
#End Region
End Class
