''' <summary>
''' Exercises the serial, script and transfer calls over two linked ports that the NullModem base
''' opens anew for each test. Bytes and single characters cross from COM1 to COM2, a script on one
''' port waits for text sent from the other, and a YMODEM file goes from COM1 to a folder on COM2.
''' The error codes returned for bad ports, bad arguments and calls made out of turn are also
''' checked. Tests that start scripts or transfers poll the matching driver until it stops reporting
''' running, and each transfer test pairs xyAcquire with xyRelease.
''' </summary>
Public Class JobTests
	Inherits NullModem

	<Fact>
	Public Sub SerialPortsCarryBytes()
		For Each port In {COM1, COM2}
			Assert.Equal(0, SioBaud(port, WSC_Baud9600))
			Assert.Equal(0, SioParms(port, WSC_NoParity, WSC_OneStopBit, WSC_WordLength8))
		Next
		Dim text As String = "Hello, modem"
		Assert.Equal(text.Length, SioPuts(COM1, text, text.Length))
		' Waits up to 2000 ms for all 12 characters to reach COM2, so that the read sees the whole
		' text.
		SpinWait.SpinUntil(Function() SioRxQue(COM2) = text.Length, 2000)
		Dim buffer As String = Space(64)
		Assert.Equal(text.Length, SioGets(COM2, buffer, 64))
		' This passes only if SioGets shortens the 64-space buffer to the 12 characters it read.
		Assert.Equal(text, buffer)
		Assert.Equal(1, SioPutc(COM1, Asc("Z")))
		SpinWait.SpinUntil(Function() SioRxQue(COM2) = 1, 2000)
		Assert.Equal(Asc("Z"), SioGetc(COM2))
		Assert.Equal(IE_BAUDRATE, SioBaud(COM1, 10))
	End Sub

	<Fact>
	Public Sub ScriptWaitsForSentText()
		' The wait is armed on COM2 before COM1 sends, so ATZ cannot pass unseen.
		Assert.Equal(1, mioWaitFor(COM2, 2000, "ATZ"))
		Assert.Equal(1, mioSendTo(COM1, 5, "ATZ" & vbCr))
		Do While mioDriver(COM1) = MIO_RUNNING Or mioDriver(COM2) = MIO_RUNNING
			Thread.Sleep(1)
		Loop
		Assert.Equal(1, mioResult(COM2))
		Assert.Equal(1, mioWaitFor(COM2, 200, "OK"))
		Do While mioDriver(COM2) = MIO_RUNNING
			Thread.Sleep(1)
		Loop
		' OK never arrives within 200, so a result of 0 marks the timeout.
		Assert.Equal(0, mioResult(COM2))
	End Sub

	<Fact>
	Public Sub YmodemCarriesAFile()
		Dim folder = Directory.CreateTempSubdirectory().FullName
		Dim data(2999) As Byte
		Random.Shared.NextBytes(data)
		File.WriteAllBytes("sent.bin", data)
		Assert.Equal(XY_NO_ERROR, xyAcquire(COM1, COM2))
		Assert.Equal(XY_NO_ERROR, xySetString(COM2, XY_SET_FILES_DIR, folder))
		' The receiver starts first, so it is ready before the sender begins.
		Assert.Equal(XY_NO_ERROR, xyStartRx(COM2, "", Asc("C"), 1))
		Assert.Equal(XY_NO_ERROR, xyStartTx(COM1, "sent.bin", 0, 1))
		Do While xyDriver(COM1) = XY_RUNNING Or xyDriver(COM2) = XY_RUNNING
			Thread.Sleep(10)
		Loop
		Assert.Equal(data, File.ReadAllBytes(Path.Combine(folder, "sent.bin")))
		Assert.Equal(XY_NO_ERROR, xyGetParameter(COM1, XY_GET_ERROR_CODE))
		Assert.Equal(XY_NO_ERROR, xyGetParameter(COM2, XY_GET_ERROR_CODE))
		Assert.Equal(XY_NO_SUCH_FILE_ERROR, xyStartTx(COM1, "missing.bin", 0, 1))
		xyRelease()
	End Sub

	<Fact>
	Public Sub SerialCallsAnswerTheirErrors()
		Assert.Equal(IE_OPEN, SioReset(COM1, 1024, 1024))
		Assert.Equal(IE_BADID, SioReset(20, 1024, 1024))
		Assert.Equal(IE_NOPEN, SioGetc(COM3))
		Assert.Equal(IE_BYTESIZE, SioParms(COM1, WSC_NoParity, WSC_OneStopBit, 9))
		Assert.Equal(WSC_RANGE, SioFlow(COM1, Asc("X")))
		Assert.Equal(WSC_NO_DATA, SioGetc(COM2))
		Assert.Equal(0, SioUnGetc(COM2, Asc("Q")))
		Assert.Equal(Asc("Q"), SioGetc(COM2))
	End Sub

	<Fact>
	Public Sub ScriptCommandsTakeTurns()
		Assert.Equal(IE_NOPEN, mioQuiet(COM3, 10))
		Assert.Equal(1, mioQuiet(COM2, 1000))
		' The running quiet period keeps COM2 busy until mioBreak stops it and leaves the result
		' at 0.
		Assert.Equal(WSC_BUSY, mioWaitFor(COM2, 10, "X"))
		mioBreak(COM2)
		Assert.Equal(MIO_IDLE, mioDriver(COM2))
		Assert.Equal(0, mioResult(COM2))
	End Sub

	<Fact>
	Public Sub TransfersAnswerTheirErrors()
		File.WriteAllBytes("empty.bin", {})
		Assert.Equal(XY_PORT_RANGE_ERROR, xyAcquire(COM2, COM1))
		Assert.Equal(XY_NO_ERROR, xyAcquire(COM1, COM2))
		Assert.Equal(XY_PORT_RANGE_ERROR, xyStartRx(COM3, "x", Asc("C"), 0))
		Assert.Equal(XY_NOT_NCG_ERROR, xyStartRx(COM2, "x", Asc("Q"), 0))
		Assert.Equal(XY_EMPTY_FILE_ERROR, xyStartTx(COM1, "empty.bin", 0, 0))
		Assert.Equal(XY_NOT_ACTIVE_ERROR, xyAbort(COM2))
		Assert.Equal(XY_NO_ERROR, xyStartRx(COM2, "x", Asc("C"), 0))
		Assert.Equal(XY_ALREADY_ACTIVE_ERROR, xyStartRx(COM2, "x", Asc("C"), 0))
		Assert.Equal(XY_NO_ERROR, xyAbort(COM2))
		' After an abort, the error code reads as aborted rather than as no error.
		Assert.Equal(XY_ABORTED_ERROR, xyGetParameter(COM2, XY_GET_ERROR_CODE))
		xyRelease()
	End Sub
End Class
