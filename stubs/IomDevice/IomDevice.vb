' A stand-in for the I/O module itself (a device, not rebuilt). It listens on 127.0.0.1 at the port
' given as the first argument and answers each command (ending CR) as the module's code expects.
' Its inputs are wired to its outputs; the further arguments are the analog channels' counts.
Public Module IomDevice
	Dim Latch(255) As Integer
	Dim Counts(7) As Integer
	
	Sub Main(ByVal Args() As String)
		Dim I As Integer
		For I = 1 To Args.Length - 1
			Counts(I - 1) = CInt(Args(I))
		Next
		Dim Lsn As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(Args(0)))
		Lsn.Start()
		Do
			Dim Link As System.Net.Sockets.TcpClient = Lsn.AcceptTcpClient()
			Dim T As New System.Threading.Thread(Sub() Serve(Link))
			T.IsBackground = True
			T.Start()
		Loop
	End Sub
	
	Sub Serve(ByVal Link As System.Net.Sockets.TcpClient)
		Dim St As System.IO.Stream = Link.GetStream()
		Dim Cm As String = ""
		Dim B As Integer = St.ReadByte()
		Do While B >= 0
			If B = 13 Then
				Console.WriteLine(Cm)
				Dim Bs() As Byte = System.Text.Encoding.ASCII.GetBytes(Answer(Cm))
				St.Write(Bs, 0, Bs.Length)
				Cm = ""
			Else
				Cm = Cm & Chr(B)
			End If
			B = St.ReadByte()
		Loop
		Link.Close()
	End Sub
	
	Function Hx(ByVal Cm As String, ByVal At As Integer, ByVal Ln As Integer) As Integer
		Hx = CInt("&H" & Mid(Cm, At, Ln))
	End Function
	
	Function Answer(ByVal Cm As String) As String
		Dim I As Integer
		Answer = ""
		SyncLock Latch
			Select Case Left(Cm, 2)
				Case "EO"
					Latch(Hx(Cm, 3, 2)) = Hx(Cm, 5, 2)
				Case "EN"
					Latch(Hx(Cm, 3, 2)) = Latch(Hx(Cm, 3, 2)) Or (1 << Hx(Cm, 5, 1))
				Case "EF"
					Latch(Hx(Cm, 3, 2)) = Latch(Hx(Cm, 3, 2)) And Not (1 << Hx(Cm, 5, 1))
				Case "ET", "EC"
					Array.Clear(Latch, 0, Latch.Length)
				Case "EI"
					Answer = "EI:" & Right("0" & Hex(Latch(Hx(Cm, 3, 2))), 2)
				Case "GB"
					Answer = "GB:"
					For I = Hx(Cm, 3, 2) * 16 To Hx(Cm, 3, 2) * 16 + 15
						Answer = Answer & Right("0" & Hex(Latch(I)), 2)
					Next
				Case "GA"
					Answer = "GA:" & Right("000" & Hex(Counts(0)), 4)
					If Cm <> "GA" Then
						Answer = "GA:"
						For I = 0 To 7
							Answer = Answer & Right("0" & Hex(Counts(I)), 2)
						Next
					End If
				Case "Z"
					Answer = "Z:OK"
			End Select
		End SyncLock
		If Answer <> "" Then Answer = Answer & vbCrLf
	End Function
End Module
