' A stand-in for the MSComm serial control, an ActiveX control that has no COM here. It carries the
' same characters over TCP to the host:port named by the environment variable IOM_PORT, where a
' serial-to-TCP server or the I/O module stand-in (stubs/IomDevice) listens.
Namespace AxMSCommLib
	Public Class AxMSComm
		Private Link As System.Net.Sockets.TcpClient
		
		' Setting True connects.
		Public WriteOnly Property PortOpen() As Boolean
			Set(ByVal Value As Boolean)
				If Value Then
					Dim Adr() As String = Split(Environment.GetEnvironmentVariable("IOM_PORT"), ":")
					Link = New System.Net.Sockets.TcpClient(Adr(0), CInt(Adr(1)))
				End If
			End Set
		End Property
		
		Public WriteOnly Property Output() As String
			Set(ByVal Value As String)
				Dim Bs() As Byte = System.Text.Encoding.ASCII.GetBytes(Value)
				Link.GetStream().Write(Bs, 0, Bs.Length)
			End Set
		End Property
		
		' Setting 0 drops what waits.
		Public WriteOnly Property InBufferCount() As Short
			Set(ByVal Value As Short)
				Do While Link.Available > 0
					Link.GetStream().ReadByte()
				Loop
			End Set
		End Property
		
		' One character a call (InputLen = 1), or "" when nothing waits.
		Public ReadOnly Property Input() As String
			Get
				If Link.Available = 0 Then Return ""
				Return Chr(Link.GetStream().ReadByte())
			End Get
		End Property
	End Class
End Namespace
