''' <summary>
''' Declares the library's enumerations for display profiles, profile actions, color targets,
''' product types, I/O direction, tri-state test results, panel types, calibration types and yes/no
''' answers. Several reserve -1 for an invalid or unknown member.
''' </summary>
Public Enum eDISPLAYPROFILE
	INVALID_PROFILE = -1
	dpSIMULATION = 0 '  reference mode
	dpCONTROL_ROOM = 1
	dpLOW_AMBIENT = 2
	dpON_CAMERA = 3
	dpSECURITY = 4
	dpSTUDIO_MONITOR = 5
	dpECO = 6
	''' <summary>
	''' LAST_PROFILE equals dpECO's 6, so the numbered profiles run 0 to 6, and dpCUSTOM at 255 lies
	''' outside that range.
	''' </summary>
	LAST_PROFILE = 6
	dpCUSTOM = 255
End Enum

Public Enum eDISPLAYPROFILEACTION
	INVALID_ACTION = -1
	dpaCLEAR_ALL = 0
	dpaCLEAR_CURRENT = 1
	dpaCOPY_FACTORY = 3
	dpaRESTORE_FACTORY = 4
End Enum

Public Enum eCOLORTARGET
	INVALID_TARGET = -1
	ctRED = 0
	ctGREEN = 1
	ctBLUE = 2
	ctYELLOW = 3
	ctCYAN = 4
	ctMAGENTA = 5
	ctWHITE = 6
	ctALL = 255
End Enum

Public Enum ePRODUCTTYPE
	INVALID_PRODUCTTYPE = -1
	pdPUMA = 0
	pdLION = 1
	pdWILDCAT = 2
	pdBENGAL = 3
	pdMARGAY = 4
	pdBOBCATX = 5
	pdCARLSBAD = 6
	pdRAINIER = 7
	pdSHASTA = 8
	pdmXL = 10
	pdMARG_V6R_5SEG = 11
	pdMARG_V6R_6SEG = 12
	pdMATRIX = 13
	pdEVEREST = 14
	pdDXL = 15
	pdMOSAIC = 16
	pdMATRIX2 = 17
	pdLED3 = 18
End Enum

Public Enum IO_Direction
	RECV
	SEND
	mark
End Enum

Public Enum TriStateResult
	NoResult
	Pass
	Fail
	Marginal
End Enum

''' <summary>
''' Members without a value count on from -1, so MX46 = 0 and MX55 = 2. Each panel type has a
''' value of its own, 0 to 9.
''' </summary>
Public Enum PanelType
	Unknown = -1
	MX46
	LX46
	MX55
	HX60
	MX55HDS = 4
	MX46HDS = 5
	LX46HDS = 6
	LX55HDS = 7
	LX553DS = 8
	LX463DS = 9
	Invalid = 10
End Enum

Public Enum CalibrationType
	Unknown
	Rainier
	Margay2
End Enum

Public Enum Answer
	NO = -1
	''' <summary>
	''' UNKNOWN follows NO, so it is 0 and YES is 1.
	''' </summary>
	UNKNOWN
	YES
End Enum
