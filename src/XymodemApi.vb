' Declares the functions exported by XYM32.DLL, with constants for its two driver states, its
' error codes and its parameter selectors. The getter selectors 0 to 13 go to xyGetParameter and
' the setter selectors from 52 up go to xySetParameter. XY_SET_FILES_DIR, at 58, belongs with the
' string parameters handled by xySetString. Every function except xyAcquire and xyRelease takes a
' single port number first.
Option Strict Off
Option Explicit On 
Module XymodemApi
	
	' The XY_IDLE and XY_RUNNING constants can be compared with
	' return values of the xyDriver function.
	
	Public Const XY_IDLE As Integer = 0
	Public Const XY_RUNNING As Integer = 1
	
	''' <summary>
	''' Success is 0, and every failure code lies between -300 and -320. This band does not overlap
	''' the IE_ (-1 to -12) or WSC_ (-100 to -106) bands, so a code's range separates these errors
	''' from the serial library's.
	''' </summary>
	Public Const XY_NO_ERROR As Integer = 0
	Public Const XY_UNKNOWN_ERROR As Integer = (-300)
	Public Const XY_ALREADY_ACTIVE_ERROR As Integer = (-301)
	Public Const XY_CANNOT_OPEN_ERROR As Integer = (-302)
	Public Const XY_EMPTY_FILE_ERROR As Integer = (-303)
	Public Const XY_NO_STARTUP_CHAR_ERROR As Integer = (-304)
	Public Const XY_NOT_NCG_ERROR As Integer = (-305)
	Public Const XY_DISK_READ_ERROR As Integer = (-306)
	Public Const XY_NO_EOT_ACK_ERROR As Integer = (-307)
	Public Const XY_INTERNAL_ERROR As Integer = (-308)
	Public Const XY_CANCELLED_ERROR As Integer = (-309)
	Public Const XY_OUT_OF_SYNC_ERROR As Integer = (-310)
	Public Const XY_RETRIES_ERROR As Integer = (-311)
	Public Const XY_BAD_PACKET_NBR_ERROR As Integer = (-312)
	Public Const XY_TIMED_OUT_ERROR As Integer = (-313)
	Public Const XY_NO_SUCH_FILE_ERROR As Integer = (-314)
	Public Const XY_NOT_ACTIVE_ERROR As Integer = (-315)
	Public Const XY_PORT_RANGE_ERROR As Integer = (-316)
	Public Const XY_DISK_WRITE_ERROR As Integer = (-317)
	Public Const XY_ABORTED_ERROR As Integer = (-318)
	Public Const XY_MEMORY_ERROR As Integer = (-319)
	Public Const XY_SHORT_PACKET As Integer = (-320)
	
	Public Const XY_GET_ERROR_CODE As Integer = 0
	Public Const XY_GET_ERROR_STATE As Integer = 1
	Public Const XY_GET_PACKET As Integer = 2
	Public Const XY_GET_STATE As Integer = 3
	Public Const XY_GET_FILE_SIZE As Integer = 4
	Public Const XY_GET_NBR_NAKS As Integer = 5
	Public Const XY_GET_DEBUG As Integer = 6
	Public Const XY_GET_LAST_GET As Integer = 7
	Public Const XY_GET_LAST_PUT As Integer = 8
	Public Const XY_GET_GET_COUNT As Integer = 9
	Public Const XY_GET_PUT_COUNT As Integer = 10
	Public Const XY_GET_DRVER_COUNT As Integer = 11
	Public Const XY_GET_VERSION As Integer = 12
	Public Const XY_GET_BUILD As Integer = 13
	
	''' <summary>
	''' Setter selectors begin at 52, well apart from the getter range 0 to 13, so the two groups
	''' never share a value.
	''' </summary>
	Public Const XY_SET_NAK_RATE As Integer = 52
	Public Const XY_SET_EOF_CHAR As Integer = 53
	Public Const XY_SET_STARTUP_WAIT As Integer = 54
	Public Const XY_SET_ONE_SECOND As Integer = 55
	
	' String parameters (add to the following):
	
	Public Const XY_SET_FILES_DIR As Integer = 58
	''' <summary>
	''' xyError is the only Sub here, so it returns no status, and its text comes back only through
	''' cText.
	''' </summary>
	Public Declare Sub xyError Lib "XYM32.DLL" (ByVal Port As Integer, ByRef cText As String)
	Public Declare Function xyAbort Lib "XYM32.DLL" (ByVal Port As Integer) As Integer
	''' <summary>
	''' xyAcquire takes a First and a Last port number, the only call here that spans a range of
	''' ports. xyRelease, by contrast, takes no port at all.
	''' </summary>
	Public Declare Function xyAcquire Lib "XYM32.DLL" (ByVal First As Integer, ByVal Last As Integer) As Integer
	Public Declare Function xyDebug Lib "XYM32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function xyDriver Lib "XYM32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function xyGetFileName Lib "XYM32.DLL" (ByVal Port As Integer, ByRef Text As String, ByVal Size As Integer) As Integer
	Public Declare Function xyGetMessage Lib "XYM32.DLL" (ByVal Port As Integer, ByRef Text As String, ByVal Size As Integer) As Integer
	Public Declare Function xyGetParameter Lib "XYM32.DLL" (ByVal Port As Integer, ByVal ParmName As Integer) As Integer
	Public Declare Function xySetParameter Lib "XYM32.DLL" (ByVal Port As Integer, ByVal ParmName As Integer, ByVal ParmValue As Integer) As Integer
	Public Declare Function xyRelease Lib "XYM32.DLL" () As Integer
	''' <summary>
	''' xyStartRx and xyStartTx take the same kinds of argument: a port, a ByRef string Buffer, one
	''' integer option (NCGchar for receive, OneKflag for send) and a Batch integer.
	''' </summary>
	Public Declare Function xyStartRx Lib "XYM32.DLL" (ByVal Port As Integer, ByRef Buffer As String, ByVal NCGchar As Integer, ByVal Batch As Integer) As Integer
	Public Declare Function xyStartTx Lib "XYM32.DLL" (ByVal Port As Integer, ByRef Buffer As String, ByVal OneKflag As Integer, ByVal Batch As Integer) As Integer
	Public Declare Function xySetString Lib "XYM32.DLL" (ByVal Port As Integer, ByVal ParmName As Integer, ByRef Text As String) As Integer
	
End Module
