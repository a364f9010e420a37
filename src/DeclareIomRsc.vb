' Drives an external I/O controller over the serial control MSComm1 on FrIomRSC by sending short
' ASCII commands built from a two-letter code, hex fields and a carriage return. Output writes are
' mirrored into the shadow table OutTbl, so output ports are later read back from that table
' rather than from the device. Queries go through SndGetRep, which collects the reply into the
' shared string Receive. Callers then parse hex fields from Receive starting at character 4.
' Timing uses tick-count slots in Ztim, set by TimZset and read by GetTim.
Option Strict Off
Option Explicit On 

Module DeclareIomRsc
	''' <summary>
	''' Shadow of the output ports, indexed through GetOutTblNo rather than by port number.
	''' </summary>
	Public OutTbl(40) As Short 
	Public ADvalue(8) As Double
	Public Frq1 As Short 
	Public Frq2 As Short 
	Public dBm1 As Short 
	Public dBm2 As Short 
	Public Sw1 As Short 
	Public Sw2 As Short 
	Public AgDir As Short 
	Public Dtmf As Short 
	Public DaAdr As Short 
	Public DaDat As Short 
	Public Curt As Short 
	Public Clkt As Integer 
	Public Rydt As Short 
	
	Public Receive As String 
	
	''' <summary>
	''' Environment.TickCount is in milliseconds, so every timeout and elapsed value in this module
	''' is in milliseconds.
	''' </summary>
	Public Function GetTickCount() As Integer
		GetTickCount = Environment.TickCount
	End Function
	Public Ztim(100) As Integer 
	Public DTiom(7,1) As Short 
	
	Sub PortOut(ByRef PT As Short, ByRef DT As Short)
		Dim wk As String 
		
		' Each field is padded to two hex digits, so PT=5 and DT=255 send "EO05FF".
		wk = "EO" & Right("0" & Hex(PT), 2) & Right("0" & Hex(DT), 2) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		' The shadow is updated after the command is sent, so PortQinp reflects this value without
		' asking the device.
		OutTbl(GetOutTblNo(PT)) = DT
		
	End Sub
	
	Sub BitOn(ByRef PT As Short, ByRef BT As Short)
		Dim wk As String 
		Dim pn As Short
		
		' Only the last hex digit of BT is sent, so bit numbers run from 0 to 15.
		wk = "EN" & Right("0" & Hex(PT), 2) & Right(Hex(BT), 1) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		pn = GetOutTblNo(PT)
		OutTbl(pn) = OutTbl(pn) Or (2 ^ BT)
		
	End Sub
	
	Sub BitOff(ByRef PT As Short, ByRef BT As Short)
		Dim wk As String 
		Dim pn As Short
		
		wk = "EF" & Right("0" & Hex(PT), 2) & Right(Hex(BT), 1) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		pn = GetOutTblNo(PT)
		OutTbl(pn) = OutTbl(pn) And (Not (2 ^ BT))
		
	End Sub
	
	Sub LineCurrent(ByRef CUR As Short)
		Dim wk As String 
		
		wk = "BL" & Right("0" & Hex(CUR), 2) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub Click(ByRef CLK As Integer)
		Dim wk As String 
		
		' Padded to six hex digits, so CLK=&H1234 sends "BC001234".
		wk = "BC" & Right("00000" & Hex(CLK), 6) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub ContRelay(ByRef RY As Short)
		Dim wk As String 
		
		wk = "BR" & Right("000" & Hex(RY), 4) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub ContBellDA(ByRef DA As Short)
		Dim wk As String 
		
		wk = "AB" & Right("00" & Hex(DA), 3) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub ContSigSW(ByRef SW As Short)
		Dim wk As String 
		
		wk = "AS" & Right("0" & Hex(SW), 2) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub ContDirect(ByRef DI As Short)
		Dim wk As String 
		
		wk = "AI" & Right("000" & Hex(DI), 4) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub ContLevel(ByRef db As Short)
		Dim wk As String 
		
		wk = "AL" & Right("000" & Hex(db), 4) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	
	Sub ContFreq(ByRef OS As Short, ByRef FQ As Short)
		Dim wk As String 
		
		' OS is not padded, so it forms a single digit only for values 0 to 15.
		wk = "AF" & Hex(OS) & Right("000" & Hex(FQ), 4) & Chr(13)
		FrIomRSC.MSComm1.Output = wk
		
	End Sub
	
	Sub ExchgLine(ByRef lef As Short, ByRef XL As String)
		Dim wk As String 
		
		wk = "FX" & Right(Hex(lef), 1) & XL & Chr(13)
		FrIomRSC.MSComm1.Output = wk
	End Sub
	
	Sub PortInit(ByRef Dmy As Short)
		
		Dim I As Short 
		
		FrIomRSC.MSComm1.Output = "ET" & Chr(13)
		For I = 0 To 39
			OutTbl(I) = 0
		Next 
	End Sub
	
	Sub AllOutClear()
		
		Dim I As Short 
		
		FrIomRSC.MSComm1.Output = "EC" & Chr(13)
		For I = 0 To 39
			OutTbl(I) = 0
		Next 
	End Sub
	
	''' <summary>
	''' Returns -1 when the bit is set in the shadow table and 0 otherwise; the device is not
	''' queried.
	''' </summary>
	Function TestQbit(ByRef PT As Short, ByRef BX As Short) As Short
		Dim wk As Short 
		
		wk = PortQinp(PT)
		If wk And (2 ^ BX) Then
			TestQbit = -1
		Else
			TestQbit = 0
		End If
		
	End Function
	
	Function TestIbit(ByRef PT As Short, ByRef BX As Short) As Short
		Dim wk As Short 
		
		wk = PortIinp(PT)
		If wk And (2 ^ BX) Then
			TestIbit = -1
		Else
			TestIbit = 0
		End If
		
	End Function
	
	Function PortQinp(ByRef PT As Short) As Short
		PortQinp = OutTbl(GetOutTblNo(PT))
	End Function
	
	Function PortIinp(ByRef PT As Short) As Short 
		Dim wk As Short 
		
		' The return code is discarded, so after a failed exchange the value is parsed from
		' whatever Receive holds, and unparsable text yields 0.
		wk = SndGetRep("EI" & Right("0" & Hex(PT), 2), 0)
		PortIinp = Val("&H" & Mid(Receive, 4, 2))
		
	End Function
	
	Sub GetIOBlockData(ByRef blk As Short)
		Dim I As Short 
		Dim j As Short
		Dim Pc As Short
		Dim wk As Short
		
		wk = SndGetRep("GB" & Right("0" & Hex(blk), 2), 0)
		Pc = 0
		For j = 0 To 1
			For I = 0 To 7
				' The reply carries 16 two-digit hex values, and the inner loop fills DTiom(0..7,
				' 0) before DTiom(0..7, 1).
				DTiom(I, j) = Val("&H" & Mid(Receive, 4 + Pc, 2))
				Pc = Pc + 2
			Next 
		Next 
		
	End Sub
	
	'-----------------------------------------------------------------------------
	
	Function GetADL() As Short 
		Dim wk As Short 
		
		wk = SndGetRep("GA", 0)
		GetADL = Val("&H" & Mid(Receive, 4, 4))
		
	End Function
	
	'-----------------------------------------------------------------------------
	
	Function GetAD(ByRef dbfl As Short) As Single
		
		Dim db As Single 
		Dim rg As Single 
		
		db = GetADL()
		' Bits 3 and 4 of output port 32's shadow select the range, so values 0 to 3 give rg of
		' 10, 1, 0.1 and 0.01. In dB mode that becomes an offset of 20, 0, -20 or -40 added to a
		' reading in tenths of a dB; otherwise the raw value is scaled by rg/100.
		rg = 10 / 10 ^ ((PortQinp(32) \ 8) And 3)
		If dbfl Then
			rg = 20 * (System.Math.Log(rg) / System.Math.Log(10))
			GetAD = db / 10 + rg
		Else
			rg = rg / 100
			GetAD = db * rg
		End If
		
	End Function
	
	'-----------------------------------------------------------------------------
	
	Sub GetADmulti(ByRef mask As Short, ByRef tmh As Short, ByRef dbfl As Short)
		
		Dim wk As Short 
		Dim I As Short 
		Dim db As Short 
		Dim MAX As Short 
		Dim rg As Single 
		Dim ZZ As Single 
		
		For I = 0 To 7
			If (mask And (2 ^ I)) Then
				MAX = MAX + 1
			End If
		Next 
		' MAX counts the bits set in mask and scales the reply timeout: mask=&H05 with tmh=10
		' sends "GA0A05" and allows 30.
		wk = SndGetRep("GA" & Right("0" & Hex(tmh), 2) & Right("0" & Hex(mask), 2), tmh * (MAX + 1))
		rg = 10 / 10 ^ ((PortQinp(32) \ 8) And 3)
		If dbfl Then
			rg = 20 * (System.Math.Log(rg) / System.Math.Log(10))
		Else
			rg = rg / 100
		End If
		
		For I = 0 To 7
			' All eight slots are parsed whatever the mask, each from two hex digits.
			db = Val("&H" & Mid(Receive, 4 + I * 2, 2))
			If dbfl Then
				ZZ = db / 10 + rg
			Else
				ZZ = db * rg
			End If
			ADvalue(I) = ZZ
		Next 
	End Sub
	
	Function SndGetRep(ByVal cm As String, ByVal tout As Short) As Short
		Dim wk As String 
		Dim I As Short 
		Dim ZZ As Short 
		Dim Rc As Short 
		
		'  Ｃ／Ｒが得られればＣ／Ｒの代わりに応答データのタイムアウトを定める
        If tout Then cm = cm & Right("000" & Hex(tout), IIf(tout > &HFF, 4, 2))
		
		' 要求されたタイムアウトを10倍した値にスタンバイタイムを加える
		tout = tout * 10 + 1000
		' 入力バッファをクリアする
		FrIomRSC.MSComm1.InBufferCount = 0
		
		' タイムアウトで２回までコマンドを繰り返す
		For I = 0 To 1
			
			' コマンドを出力
			FrIomRSC.MSComm1.Output = cm & Chr(13)
			
			' １０ミリ秒単位タイマーを開始
			ZZ = 99
			' Slot 99 of Ztim is reserved here as the reply timer.
			Call TimZset(ZZ)
			
			' 受信データをクリア（必須）
			Receive = ""
			' Rc stays -1 unless a CR or LF arrives before the timeout.
			Rc = -1
			
			' 応答受信ループ
			Do 
				wk = FrIomRSC.MSComm1.Input
				Select Case wk
					Case vbCr
						' A CR marks success, but reading continues until an LF or the timeout.
						Rc = 0
					Case vbLf
						Rc = 0
						Exit Do
					' Empty reads also land here and are ignored, because "" sorts below a space.
					Case Is < " "
					Case Else
						Receive = Receive & wk
				End Select
				
				' タイムアウトチェック
				ZZ = 99
			Loop While GetTim(ZZ) < tout
			
			' コマンドと応答の先頭文字が一致しないならタイムアウト処理
			If Left(cm, 1) <> Left(Receive, 1) Then
				' H8sciInit itself calls SndGetRep, so a failed exchange can recurse, and the
				' counter in H8sciInit limits this.
				Call H8sciInit()
				Rc = -1
			End If
			
			If Rc = 0 Then Exit For
		Next 
		
		SndGetRep = Rc
	End Function
	
	Sub H8sciInit()
		Static Nofail As Short 
		
		Dim Rt As Short 
		Dim wk As Short 
		
		Rt = 0
		Call System.Windows.Forms.Application.DoEvents()
		
		' Every third call resets the counter and skips resynchronisation, which ends the
		' recursion when the "Z" exchange itself keeps failing; otherwise up to eight "Z" commands
		' are sent until one gets "Z:OK".
		Nofail = Nofail + 1
		If Nofail >= 3 Then
			Nofail = 0
		Else
			Do 
				wk = SndGetRep("Z", 0)
				If wk = 0 And Receive = "Z:OK" Then Exit Do
				Rt = Rt + 1
			Loop While Rt < 8
		End If
		
	End Sub
	
	Function GetOutTblNo(ByRef PT As Short) As Short 
		Dim nx As Short
		
		' Ports &H00 to &H0F map directly to 0 to 15, while higher ports map to 10+6*(PT\16) plus
		' the low nibble, so &H21 maps to 23 and &H20 maps to 22.
		If PT And &HF0 Then
			nx = 10 + 6 * (PT \ 16)
		Else
			nx = 0
		End If
		GetOutTblNo = nx + (PT And &HF)
	End Function
	
	Sub TimZset(ByRef tn As Short)
		
		' Only slots 0 to 100 exist; a larger index is ignored here, and GetTim returns 0 for it.
		If tn <= 100 Then Ztim(tn) = GetTickCount()
		
	End Sub
	
	Function GetTim(ByRef tn As Short) As Integer
		If tn <= 100 Then 
			GetTim = GetTickCount() - Ztim(tn)
		Else
			GetTim = 0
		End If
	End Function
	
	Public Sub WaitH(ByRef tw As Short)
		
		Static ZZ As Integer 
		
		ZZ = GetTickCount() 
		' A busy loop of tw milliseconds with no DoEvents, so the form does not process messages
		' while waiting.
		Do While GetTickCount() - ZZ < tw
		Loop
		
	End Sub
End Module
