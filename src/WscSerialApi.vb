' Declares the functions exported by WSC32.DLL together with the integer codes they take and
' return: port numbers, parity, stop bits, word length, baud, line errors, break, control lines,
' flow control and error results. The module keeps no state of its own. Callers pass a value from
' the COM group as the Port argument and pick each other argument from the matching group, for
' example SioParms(COM1, WSC_NoParity, WSC_OneStopBit, WSC_WordLength8).
Option Strict Off
Option Explicit On 
Module WscSerialApi
	
	' Port numbers: (miscellaneous)
	
	Public Const COM1 As Integer = 0
	''' <summary>
	''' Port numbers are zero-based: each COMn constant is n minus 1, so COM2 is 1 and COM20 is 19,
	''' and that number, not the name's digit, goes in the Port argument.
	''' </summary>
	Public Const COM2 As Integer = 1
	Public Const COM3 As Integer = 2
	Public Const COM4 As Integer = 3
	Public Const COM5 As Integer = 4
	Public Const COM6 As Integer = 5
	Public Const COM7 As Integer = 6
	Public Const COM8 As Integer = 7
	Public Const COM9 As Integer = 8
	Public Const COM10 As Integer = 9
	Public Const COM11 As Integer = 10
	Public Const COM12 As Integer = 11
	Public Const COM13 As Integer = 12
	Public Const COM14 As Integer = 13
	Public Const COM15 As Integer = 14
	Public Const COM16 As Integer = 15
	Public Const COM17 As Integer = 16
	Public Const COM18 As Integer = 17
	Public Const COM19 As Integer = 18
	Public Const COM20 As Integer = 19
	
	' These are parity constants:
	
	Public Const WSC_NoParity As Integer = 0
	''' <summary>
	''' Parity codes run 0 to 4 in the order none, odd, even, mark and space, and are passed as the
	''' Parity argument of SioParms.
	''' </summary>
	Public Const WSC_OddParity As Integer = 1
	Public Const WSC_EvenParity As Integer = 2
	Public Const WSC_MarkParity As Integer = 3
	Public Const WSC_SpaceParity As Integer = 4
	
	' These are stop-bits constants
	
	Public Const WSC_OneStopBit As Integer = 0
	''' <summary>
	''' Stop-bit values are codes, not counts: one stop bit is 0, so passing a literal 1 selects
	''' WSC_One5StopBit instead.
	''' </summary>
	Public Const WSC_One5StopBit As Integer = 1
	Public Const WSC_TwoStopBits As Integer = 2
	
	' These are character-length constants:
	
	Public Const WSC_WordLength5 As Integer = 5
	''' <summary>
	''' Unlike the other parameter groups, word-length values equal the number of data bits, 5
	''' through 8, so the literal count can go straight into the WordLength argument of SioParms.
	''' </summary>
	Public Const WSC_WordLength6 As Integer = 6
	Public Const WSC_WordLength7 As Integer = 7
	Public Const WSC_WordLength8 As Integer = 8
	
	' These are the baud codes:
	
	Public Const WSC_Baud110 As Integer = 0
	''' <summary>
	''' Baud values are indexes, not rates: SioBaud(COM1, WSC_Baud9600) passes 5, and 115200 baud is
	''' code 9.
	''' </summary>
	Public Const WSC_Baud300 As Integer = 1
	Public Const WSC_Baud1200 As Integer = 2
	Public Const WSC_Baud2400 As Integer = 3
	Public Const WSC_Baud4800 As Integer = 4
	Public Const WSC_Baud9600 As Integer = 5
	Public Const WSC_Baud19200 As Integer = 6
	Public Const WSC_Baud38400 As Integer = 7
	Public Const WSC_Baud57600 As Integer = 8
	Public Const WSC_Baud115200 As Integer = 9
	
	'                Line Error Constants
	
	Public Const WSC_RXOVER As Integer = &H1
	''' <summary>
	''' Line error values are single-bit flags that can be combined. A value of &amp;HA, for
	''' example, is WSC_OVERRUN Or WSC_FRAME, and one flag is tested with (value And WSC_FRAME)
	''' &lt;&gt; 0.
	''' </summary>
	Public Const WSC_OVERRUN As Integer = &H2
	Public Const WSC_PARITY As Integer = &H4
	Public Const WSC_FRAME As Integer = &H8
	Public Const WSC_BREAK As Integer = &H10
	
	' Note that the TXFULL constant is NOT a real line error
	
	Public Const WSC_TXFULL As Integer = &H100
	
	' Break support constants follow:
	
	Public Const WSC_ASSERT_BREAK As Integer = 65
	Public Const WSC_CANCEL_BREAK As Integer = 67
	Public Const WSC_DETECT_BREAK As Integer = 68
	
	' Control Line function constants follow:
	
	Public Const WSC_SET_LINE As Integer = 83
	''' <summary>
	''' WSC_CLEAR_LINE has the same value, 67, as WSC_CANCEL_BREAK, so which action 67 stands for
	''' depends on the function that receives it as Cmd.
	''' </summary>
	Public Const WSC_CLEAR_LINE As Integer = 67
	Public Const WSC_READ_LINE As Integer = 82
	
	''' <summary>
	''' Every error value in this module is negative, and the values fall into two bands: IE_ codes
	''' from -1 to -12 and WSC_ codes from -100 to -106.
	''' </summary>
	Public Const IE_BADID As Integer = (-1)
	Public Const IE_OPEN As Integer = (-2)
	Public Const IE_NOPEN As Integer = (-3)
	Public Const IE_MEMORY As Integer = (-4)
	Public Const IE_DEFAULT As Integer = (-5)
	Public Const IE_HARDWARE As Integer = (-10)
	Public Const IE_BYTESIZE As Integer = (-11)
	Public Const IE_BAUDRATE As Integer = (-12)
	Public Const WSC_NO_DATA As Integer = (-100)
	''' <summary>
	''' WSC_BUSY and WSC_NO_DATA are both -100, so a result of -100 cannot tell them apart by value
	''' alone.
	''' </summary>
	Public Const WSC_BUSY As Integer = (-100)
	Public Const WSC_RANGE As Integer = (-101)
	Public Const WSC_ABORTED As Integer = (-102)
	Public Const WSC_WIN32ERR As Integer = (-103)
	Public Const WSC_EXPIRED As Integer = (-104)
	Public Const WSC_BUFFERS As Integer = (-105)
	Public Const WSC_THREAD As Integer = (-106)
	' Constants for Flow Control Type
	Public Const WSC_HARDWARE_FLOW_CONTROL As Integer = 72
	''' <summary>
	''' One of these three codes is passed as the Code argument of SioFlow.
	''' </summary>
	Public Const WSC_SOFTWARE_FLOW_CONTROL As Integer = 83
	Public Const WSC_NO_FLOW_CONTROL As Integer = 78
	''' <summary>
	''' A Declare with no character-set keyword marshals String arguments as ANSI. Where a ByRef
	''' String is passed, its length goes separately in StringSize or Size.
	''' </summary>
	Public Declare Function SioBaud Lib "WSC32.DLL" (ByVal Port As Integer, ByVal BaudCode As Integer) As Integer
	Public Declare Function SioBrkSig Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Cmd As Integer) As Integer
	Public Declare Function SioCTS Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioDCD Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioDone Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioDSR Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioDTR Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Cmd As Integer) As Integer
	Public Declare Function SioEvent Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Mask As Integer) As Integer
	Public Declare Function SioFlow Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Code As Integer) As Integer
	Public Declare Function SioGetc Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioGets Lib "WSC32.DLL" (ByVal Port As Integer, ByRef Buffer As String, ByVal StringSize As Integer) As Integer
	Public Declare Function SioInfo Lib "WSC32.DLL" (ByVal Cmd As Integer) As Integer
	Public Declare Function SioMessage Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Handle As Integer, ByVal MsgCode As Integer, ByVal Mask As Integer) As Integer
	Public Declare Function SioParms Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Parity As Integer, ByVal StopBits As Integer, ByVal WordLength As Integer) As Integer
	Public Declare Function SioPutc Lib "WSC32.DLL" (ByVal Port As Integer, ByVal AscChr As Integer) As Integer
	Public Declare Function SioPuts Lib "WSC32.DLL" (ByVal Port As Integer, ByRef Buffer As String, ByVal Size As Integer) As Integer
	Public Declare Function SioRead Lib "WSC32.DLL" (ByVal Port As Integer, ByVal RegVal As Integer) As Integer
	Public Declare Function SioReset Lib "WSC32.DLL" (ByVal Port As Integer, ByVal RxQueSize As Integer, ByVal TxQueSize As Integer) As Integer
	Public Declare Function SioRI Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioRTS Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Cmd As Integer) As Integer
	Public Declare Function SioRxClear Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioRxQue Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioStatus Lib "WSC32.DLL" (ByVal Port As Integer, ByVal Mask As Integer) As Integer
	''' <summary>
	''' SioTimer, SioInfo and SioWinError are the only functions here that take no Port argument.
	''' </summary>
	Public Declare Function SioTimer Lib "WSC32.DLL" () As Integer
	Public Declare Function SioTxClear Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioTxQue Lib "WSC32.DLL" (ByVal Port As Integer) As Integer
	Public Declare Function SioUnGetc Lib "WSC32.DLL" (ByVal Port As Integer, ByVal AscChr As Integer) As Integer
	Public Declare Function SioWinError Lib "WSC32.DLL" (ByRef Buffer As String, ByVal Size As Integer) As Integer
	
End Module
