' Built from 009 TuneArgument.vb (the copy left out there).
Namespace OMSockets
''' <summary>
''' Pairs an element with a validity flag. The constructor always overwrites the default Valid
''' of True.
''' </summary>
Public Class TuneArgument
	Sub New(ByVal ele As BELREDOR.Packet.protocol.Element, ByVal isValid As Boolean)
		Element = ele
		Valid = isValid
	End Sub
	Public Element As BELREDOR.Packet.protocol.Element
	Public Valid As Boolean = True
End Class
End Namespace
