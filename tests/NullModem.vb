''' <summary>COM1 and COM2, socat's linked pseudo-terminals, open for the test that holds them.</summary>
Public Class NullModem
	Implements IDisposable

	Private ReadOnly socat As Process

	Public Sub New()
		File.Delete("COM1")
		File.Delete("COM2")
		socat = Process.Start("socat", "pty,raw,echo=0,link=COM1 pty,raw,echo=0,link=COM2")
		SpinWait.SpinUntil(Function() File.Exists("COM1") AndAlso File.Exists("COM2"), 5000)
		Assert.Equal(0, SioReset(COM1, 1024, 1024))
		Assert.Equal(0, SioReset(COM2, 1024, 1024))
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		SioDone(COM1)
		SioDone(COM2)
		socat.Kill()
		socat.WaitForExit()
	End Sub
End Class
