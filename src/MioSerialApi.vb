' Declares six functions exported by MIO32.DLL, each taking an Integer port as its first argument,
' along with constants for three command kinds and two driver states; the module keeps no state of
' its own.
Option Strict Off
Option Explicit On 
Module MioSerialApi

	Public Const MIO_SEND_TO As Integer = 1
	Public Const MIO_WAIT_FOR As Integer = 2
	Public Const MIO_QUIET As Integer = 3
	Public Const MIO_IDLE As Integer = 0
	''' <summary>
	''' Running is -1 here, whereas XY_RUNNING in the XYMODEM module is 1, so the two running values
	''' are not interchangeable.
	''' </summary>
	Public Const MIO_RUNNING As Integer = -1
	Public Declare Function mioSendTo Lib "MIO32.DLL" (ByVal Port As Integer, ByVal Pace As Integer, ByRef Text As String) As Integer
	Public Declare Function mioQuiet Lib "MIO32.DLL" (ByVal Port As Integer, ByVal Delay As Integer) As Integer
	Public Declare Function mioWaitFor Lib "MIO32.DLL" (ByVal Port As Integer, ByVal TimeOut As Integer, ByRef Text As String) As Integer
	Public Declare Function mioResult Lib "MIO32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function mioDriver Lib "MIO32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function mioBreak Lib "MIO32.DLL" (ByVal Port As Integer) As Integer
	
End Module
