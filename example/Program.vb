''' <summary>Greets the peer on COM1 at 9600 8N1, then sends the file named by YMODEM.</summary>
Module Program

	Sub Main(args As String())
		If args.Length = 0 Then
			Console.WriteLine("Name the file to send: dotnet run --project example -- FILE")
		ElseIf SioReset(COM1, 1024, 1024) <> 0 Then
			Console.WriteLine("COM1 cannot be opened: make it as README.md shows.")
		Else
			SioBaud(COM1, WSC_Baud9600)
			SioParms(COM1, WSC_NoParity, WSC_OneStopBit, WSC_WordLength8)
			mioSendTo(COM1, 0, "HELLO" & vbCr)
			' Polled without sleeping until HELLO has gone out, because a second script command on
			' a busy port is refused.
			Do While mioDriver(COM1) = MIO_RUNNING
			Loop
			mioWaitFor(COM1, 10000, "OK")
			Do While mioDriver(COM1) = MIO_RUNNING
				Thread.Sleep(10)
			Loop
			' A result of 1 means OK arrived before the wait ran out, and 0 means it did not.
			If mioResult(COM1) <> 1 Then
				Console.WriteLine("The peer did not answer.")
			Else
				xyAcquire(COM1, COM1)
				Dim code = xyStartTx(COM1, args(0), 1, 1)
				Dim running = code = XY_NO_ERROR
				Do While running
					' The state is read before the messages are drained, so the messages left by
					' the final driver step are still printed.
					running = xyDriver(COM1) = XY_RUNNING
					Dim line As String = Space(200)
					Do While xyGetMessage(COM1, line, 200) > 0
						Console.WriteLine(line)
						line = Space(200)
					Loop
					Thread.Sleep(10)
				Loop
				' Only a failure to start is known from xyStartTx, so the transfer's own outcome
				' is read afterwards.
				If code = XY_NO_ERROR Then code = xyGetParameter(COM1, XY_GET_ERROR_CODE)
				Console.WriteLine(If(code = XY_NO_ERROR, "Sent.", "Not sent: error " & code))
				xyRelease()
			End If
			SioDone(COM1)
		End If
	End Sub

End Module
