''' <summary>
''' Holds one public UInt16 constant, dtDLP, for shared use.
''' </summary>
Public Module ClarityI2C
	Public Const dtDLP As UInt16 = &H214&
End Module
