' Each job runs from the program's own FrIomRSC.MSComm1 to the I/O module stand-in, which prints
' every command it receives into Log.
Public Class JobTests
	''' <summary>
	''' The device prints each command it receives as one line, so counting the lines in Log counts
	''' the commands sent.
	''' </summary>
	Shared ReadOnly Log As New System.IO.StringWriter
	
	Shared Sub New()
		' Set before any form loads, because opening the port reads IOM_PORT; the port number
		' matches the device's first argument.
		Environment.SetEnvironmentVariable("IOM_PORT", "127.0.0.1:47011")
		Console.SetOut(Log)
		' The device gets port 47011 and analog counts 123, 10 and 250 for channels 0 to 2; the
		' other channels stay 0.
		Dim T As New System.Threading.Thread(Sub() IomDevice.Main({"47011", "123", "10", "250"}))
		T.IsBackground = True
		T.Start()
		' Gives the listener time to start before the first form connects.
		System.Threading.Thread.Sleep(500)
	End Sub
	
	' The default form belongs to its thread: each test's thread opens it as the program does.
	Sub New()
		' Showing the form runs its Load handler, which opens the port.
		Dim F As FrIomRSC = IOMbyRSC.My.MyProject.Forms.FrIomRSC
		If Not F.Visible Then F.Show()
		' Drops commands left in Log by earlier tests.
		Log.GetStringBuilder().Clear()
	End Sub
	
	' Waits for the device to print N commands and returns them, separated by spaces.
	Function Got(ByVal N As Integer) As String
		Dim S As String = ""
		Dim W As Integer
		For W = 1 To 300
			S = Log.ToString()
			' N printed lines split into N+1 parts, so UBound reaches N. For example, three lines
			' give four parts and a UBound of 3. The loop gives up after about 3 seconds.
			If UBound(Split(S, vbLf)) >= N Then Exit For
			System.Threading.Thread.Sleep(10)
		Next
		Log.GetStringBuilder().Clear()
		Return Join(Split(S, vbLf), " ").Trim()
	End Function
	
	<Fact> Sub StartOpensThePortAndOneCommandRoundTrips()
		' Starts nonzero, so a run whose Shown handler never fires fails the check.
		Dim Rc As Short = 1
		Dim T As New System.Threading.Thread(Sub()
			Dim F As FrIomRSC = IOMbyRSC.My.MyProject.Forms.FrIomRSC
			AddHandler F.Shown, Sub()
				Rc = SndGetRep("Z", 0)
				F.Close()
			End Sub
			' Shows the startup form on this thread; Shown fires after Load has opened the port.
			IOMbyRSC.My.MyProject.Application.Run(New String() {})
		End Sub)
		T.IsBackground = True
		T.Start()
		Assert.True(T.Join(10000))
		Assert.Equal(0S, Rc)
		Assert.Equal("Z:OK", Receive)
		Assert.Equal("Z", Got(1))
	End Sub
	
	<Fact> Sub DigitalOutputKeepsTheShadow()
		PortOut(&H12, &H5A)
		BitOn(&H12, 0)
		BitOff(&H12, 3)
		Assert.Equal("EO125A EN120 EF123", Got(3))
		' Index 18 comes from GetOutTblNo(&H12). Setting bit 0 turns 0x5A into 0x5B, then clearing
		' bit 3 gives 0x53.
		Assert.Equal(&H53S, OutTbl(18))
		Assert.Equal(&H53S, PortQinp(&H12))
		Assert.Equal(-1S, TestQbit(&H12, 4))
		Assert.Equal(0S, TestQbit(&H12, 3))
	End Sub
	
	<Fact> Sub OutputTableNumbers()
		Assert.Equal(7S, GetOutTblNo(&H7))
		Assert.Equal(18S, GetOutTblNo(&H12))
		Assert.Equal(22S, GetOutTblNo(&H20))
	End Sub
	
	<Fact> Sub DigitalInputParsesThePort()
		PortOut(&H7, &HA5)
		Assert.Equal(&HA5S, PortIinp(&H7))
		Assert.Equal(-1S, TestIbit(&H7, 7))
		Assert.Equal(0S, TestIbit(&H7, 1))
		Assert.Equal("EO07A5 EI07 EI07 EI07", Got(4))
	End Sub
	
	<Fact> Sub BlockReadFillsBothRows()
		PortOut(&H1, &H11)
		PortOut(&H9, &H99)
		GetIOBlockData(0)
		Assert.Equal("EO0111 EO0999 GB00", Got(3))
		Assert.Equal(&H11S, DTiom(1, 0))
		Assert.Equal(&H99S, DTiom(1, 1))
	End Sub
	
	<Fact> Sub ResetsClearTheShadow()
		PortOut(&H7, 1)
		PortInit(0)
		Assert.Equal(0S, OutTbl(7))
		PortOut(&H7, 1)
		AllOutClear()
		Assert.Equal(0S, OutTbl(7))
		Assert.Equal("EO0701 ET EO0701 EC", Got(4))
	End Sub
	
	<Fact> Sub LineCommandsSendTheirValues()
		LineCurrent(&H12)
		Click(&H1234)
		ContRelay(&H1A)
		ExchgLine(3, "AB")
		Assert.Equal("BL12 BC001234 BR001A FX3AB", Got(4))
	End Sub
	
	<Fact> Sub SignalCommandsSendTheirValues()
		ContBellDA(&H12)
		ContSigSW(5)
		ContDirect(&H1F)
		ContLevel(&H30)
		ContFreq(1, &H3E8)
		Assert.Equal("AB012 AS05 AI001F AL0030 AF103E8", Got(5))
	End Sub
	
	<Fact> Sub OneChannelGivesCountDbAndLinear()
		PortOut(&H20, &H10)
		Assert.Equal(123S, GetADL())
		' The count 123 becomes 123/10 - 20 = -7.7.
		Assert.Equal(123 / 10 - 20, GetAD(-1), 3)
		Assert.Equal(123 * 0.001, GetAD(0), 5)
		Assert.Equal("EO2010 GA GA GA", Got(4))
	End Sub
	
	<Fact> Sub SeveralChannelsFillADvalue()
		PortOut(&H20, 0)
		GetADmulti(&H5, 10, 0)
		Assert.Equal("EO2000 GA0A051E", Got(2))
		Assert.Equal(12.3, ADvalue(0), 3)
		' Channel counts 123 and 250 divided by 10 give 12.3 and 25.0.
		Assert.Equal(25.0, ADvalue(2), 3)
	End Sub
	
	<Fact> Sub ExchangeResyncsWithZWhenNoReplyComes()
		Assert.Equal(-1S, SndGetRep("BL00", 0))
		' An unanswered command is followed by Z and sent once more, and the exchange then returns
		' -1.
		Assert.Equal("BL00 Z BL00 Z", Got(4))
	End Sub
	
	<Fact> Sub TimingMeasuresMilliseconds()
		TimZset(5)
		WaitH(50)
		Assert.InRange(GetTim(5), 50, 1000)
		Assert.Equal(0, GetTim(101))
	End Sub
End Class
