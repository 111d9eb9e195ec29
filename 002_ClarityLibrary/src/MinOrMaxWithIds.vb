''' <summary>
''' Pairs a TypeYxy reading with a string ID for each of its fields.
''' </summary>
Public Structure MinOrMaxWithIds
	Public Yxy As TypeYxy
	Public Y1ID As String
	Public xID As String
	Public y2ID As String
End Structure
