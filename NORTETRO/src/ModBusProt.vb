Imports System.IO.Ports
Imports System.Net.Sockets

'Driver ModBus RTU: la trama RTU con il suo CRC-16 viaggia sulla seriale COM<n> o su una connessione TCP
Public Class ModBusProt

#Region "ENUM"
    ''' <summary>
    ''' Values equal those of ModGen.enMediaType; OpenComm opens TCP only for MediaLan, and any
    ''' other value opens the serial port.
    ''' </summary>
    Public Enum enDriverMediaType As Integer
        MediaCOM = 0
        MediaLan = 2
    End Enum

    ''' <summary>
    ''' Chooses how SendFrame reads and judges the answer: the two echo kinds are CRC-checked and
    ''' compared with the sent frame, while the old IME kind takes the first chunk read, without CRC
    ''' check.
    ''' </summary>
    Public Enum enSendFrameType As Integer
        enTypeFrameECHO         'risposta: l'eco della trama
        enTypeFrameECHOGTW      'risposta: l'eco della trama gateway PowerBus
        enTypeFrameOldIME_1b    'risposta: un byte, "Y" se OK
    End Enum

    Public Enum enSendDataResult As Integer
        ''' <summary>
        ''' Also returned straight after writing when SendFrame is told not to wait for an answer.
        ''' </summary>
        enReturnACK
        enReturnNACK            'risposta di eccezione (funzione Or &H80) o byte diverso da "Y"
        enReturnTimeout         'nessuna risposta
        enReturnWrongAnswer     'CRC errato o risposta diversa dall'eco
        enReturnError           'comunicazione non aperta o interrotta
    End Enum
#End Region

#Region "PROPRIETA"
    Private Const GATEWAY_FUNCTION As Byte = 102
    ''' <summary>
    ''' Bytes 0 to 8 of a gateway frame hold interface address, function 102, EMSF address,
    ''' four-byte device code and two-byte length, so the inner function sits at index 9; SendFrame
    ''' looks there for the exception bit on enTypeFrameECHOGTW answers.
    ''' </summary>
    Private Const GATEWAY_HEADER As Integer = 9     'byte prima della funzione interna
    Private Const SILENCE As Double = 0.05          'secondi di silenzio che chiudono la risposta

    Public Property MediaType As enDriverMediaType = enDriverMediaType.MediaCOM
    Public Property PathLogging As String = ""
    Public Property Logging As Boolean = False
    ''' <summary>
    ''' Values below 1 still give one attempt, since SendFrame loops up to Math.Max(Retry, 1).
    ''' </summary>
    Public Property Retry As Integer = 1
    Public Property IpAddress As String = ""
    ''' <summary>
    ''' Cast straight to StopBits, so 1 means one stop bit and 2 means two; 0 is StopBits.None,
    ''' which SerialPort does not accept, so OpenComm returns False.
    ''' </summary>
    Public Property StopBit As Integer = 1

    Private lcCommPort As Integer
    Private lcBaudRate As Integer
    Private lcParity As Parity
    Private lcPort As SerialPort
    Private lcClient As TcpClient
    ''' <summary>
    ''' The one stream that SendFrame writes and ReadAnswer reads, either the serial BaseStream or
    ''' the TCP stream; while it is Nothing, SendFrame returns enReturnError.
    ''' </summary>
    Private lcStream As IO.Stream
#End Region

    ''' <summary>
    ''' Keeps port, speed and parity in fields so OpenComm can reopen later with the same settings,
    ''' then opens at once and returns that outcome, with the reason in Msg on False.
    ''' </summary>
    Public Function InitCOM(ByVal CommPort As Integer, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal Modality As cInfo_HW.enCommModality, ByRef Msg As String) As Boolean
        If Modality <> cInfo_HW.enCommModality.RTU Then
            Msg = "Protocol mode not supported: " & Modality
            Return False
        End If
        lcCommPort = CommPort
        lcBaudRate = BaudRate
        lcParity = Parity
        Return OpenComm(Msg)
    End Function

    'apre con le impostazioni di InitCOM
    Public Function OpenComm(ByRef Msg As String) As Boolean
        Try
            ' Any previous port or connection is closed first, so calling OpenComm again replaces
            ' the line instead of leaving the old one open.
            CleanUp()
            If MediaType = enDriverMediaType.MediaLan Then
                lcClient = New TcpClient
                ' The TCP port comes from the global glIPPort, not from a property of this class.
                lcClient.Connect(IpAddress, glIPPort)
                lcStream = lcClient.GetStream
                WriteFrameLog("OPEN " & IpAddress & ":" & glIPPort, {})
            Else
                ' Data bits are fixed at 8, and the name is "COM" plus the number, e.g. 3 gives
                ' COM3.
                lcPort = New SerialPort("COM" & lcCommPort, lcBaudRate, lcParity, 8, CType(StopBit, StopBits))
                lcPort.Open()
                lcStream = lcPort.BaseStream
                WriteFrameLog(String.Format("OPEN {0} {1} {2} {3}", lcPort.PortName, lcBaudRate, lcParity, lcPort.StopBits), {})
            End If
            Return True
        Catch ex As Exception
            Msg = "Communication not open: " & ex.Message
            ' A half-opened port or client is released, so lcStream stays Nothing after a failure.
            CleanUp()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Close errors are only logged; the three fields are cleared anyway and True is returned in
    ''' every case.
    ''' </summary>
    Public Function CleanUp() As Boolean
        Try
            If lcPort IsNot Nothing Then lcPort.Close()
            If lcClient IsNot Nothing Then lcClient.Close()
        Catch ex As Exception
            WriteFrameLog("CLOSE " & ex.Message, {})
        End Try
        lcPort = Nothing
        lcClient = Nothing
        lcStream = Nothing
        Return True
    End Function

    '[indirizzo interfaccia][102][indirizzo EMSF][codice dispositivo, 4 byte][lunghezza payload, 2 byte][payload]
    Public Function MakeGatewayFrame(ByVal InterfaceAddress As Integer, ByVal EMSFAddress As Integer, ByVal DeviceCode As Integer, ByVal Payload() As Byte, ByRef Frame() As Byte) As Boolean
        ' Length is header plus payload, e.g. 300 payload bytes give a 309-byte frame.
        ReDim Frame(GATEWAY_HEADER + Payload.Length - 1)
        Frame(0) = CByte(InterfaceAddress)
        Frame(1) = GATEWAY_FUNCTION
        Frame(2) = CByte(EMSFAddress)
        For appo_i As Integer = 0 To 3
            ' Most significant byte first: &H01020304 gives 01 02 03 04 at indexes 3 to 6.
            Frame(3 + appo_i) = CByte((DeviceCode >> (24 - 8 * appo_i)) And 255)
        Next
        ' Big-endian length, e.g. 300 gives 1 and 44; an address above 255 or a payload of 65536
        ' bytes or more makes CByte throw OverflowException, which nothing here catches.
        Frame(7) = CByte(Payload.Length \ 256)
        Frame(8) = CByte(Payload.Length And 255)
        Buffer.BlockCopy(Payload, 0, Frame, GATEWAY_HEADER, Payload.Length)
        Return True
    End Function

    'invia la trama (con il CRC salvo NoCRC) e ne attende la risposta; senza risposta ripete fino a Retry volte
    Public Function SendFrame(ByVal Frame() As Byte, ByRef Answer() As Byte, ByVal FrameType As enSendFrameType, ByVal Timeout As Double, Optional ByVal WaitAnswer As Boolean = True, Optional ByVal NoCRC As Boolean = False) As enSendDataResult
        Dim appo_Result As enSendDataResult = enSendDataResult.enReturnError
        Answer = Nothing
        If lcStream Is Nothing Then Return appo_Result

        Dim appo_Out() As Byte = Frame
        If Not NoCRC Then
            Dim appo_CRC As Integer = CRC16(Frame)
            ' CRC is appended low byte first, e.g. &H1234 is sent as 34 then 12.
            appo_Out = Frame.Concat({CByte(appo_CRC And 255), CByte(appo_CRC >> 8)}).ToArray
        End If

        Try
            ' Only a timeout or a short or CRC-bad answer leads to another attempt; every other
            ' answer returns at once, and a stream exception ends all attempts with Answer left
            ' Nothing.
            For appo_Try As Integer = 1 To Math.Max(Retry, 1)
                lcStream.Write(appo_Out, 0, appo_Out.Length)
                WriteFrameLog("TX", appo_Out)
                If Not WaitAnswer Then Return enSendDataResult.enReturnACK

                Dim appo_In() As Byte = ReadAnswer(Timeout, FrameType = enSendFrameType.enTypeFrameOldIME_1b)
                WriteFrameLog("RX", appo_In)
                If appo_In.Length = 0 Then
                    appo_Result = enSendDataResult.enReturnTimeout
                ElseIf FrameType = enSendFrameType.enTypeFrameOldIME_1b Then
                    Answer = appo_In
                    Return If(appo_In(0) = 89, enSendDataResult.enReturnACK, enSendDataResult.enReturnNACK)
                ElseIf appo_In.Length < 4 OrElse CRC16(appo_In) <> 0 Then
                    appo_Result = enSendDataResult.enReturnWrongAnswer
                Else
                    ' Answer loses its CRC so it can be compared with Frame, which never carries
                    ' one.
                    Answer = appo_In.Take(appo_In.Length - 2).ToArray
                    If Answer.SequenceEqual(Frame) Then Return enSendDataResult.enReturnACK
                    Dim appo_Fn As Integer = If(FrameType = enSendFrameType.enTypeFrameECHOGTW, GATEWAY_HEADER, 1)
                    ' An exception answer sets bit 7 of the function, e.g. function 3 comes back
                    ' as &H83 at index 1.
                    If Answer.Length > appo_Fn AndAlso (Answer(appo_Fn) And &H80) <> 0 Then Return enSendDataResult.enReturnNACK
                    Return enSendDataResult.enReturnWrongAnswer
                End If
            Next
        Catch ex As Exception
            WriteFrameLog("ERROR " & ex.Message, {})
            appo_Result = enSendDataResult.enReturnError
        End Try
        Return appo_Result
    End Function

    'attende il primo byte per Timeout secondi; la trama RTU finisce con il silenzio sulla linea
    Private Function ReadAnswer(ByVal Timeout As Double, ByVal OneByte As Boolean) As Byte()
        Dim appo_In As New List(Of Byte)
        Dim appo_Watch As Stopwatch = Stopwatch.StartNew
        Do While appo_Watch.Elapsed.TotalSeconds < If(appo_In.Count = 0, Timeout, SILENCE)
            Dim appo_Count As Integer = If(lcClient IsNot Nothing, lcClient.Available, lcPort.BytesToRead)
            If appo_Count > 0 Then
                Dim appo_Buf(appo_Count - 1) As Byte
                appo_Count = lcStream.Read(appo_Buf, 0, appo_Count)
                appo_In.AddRange(appo_Buf.Take(appo_Count))
                ' The first read may already hold several bytes, and all of them are kept.
                If OneByte Then Exit Do
                appo_Watch.Restart()
            Else
                Threading.Thread.Sleep(2)
            End If
        Loop
        Return appo_In.ToArray
    End Function

    'CRC-16 ModBus (polinomio &HA001, iniziale &HFFFF); su una trama con il suo CRC vale 0
    Private Function CRC16(ByVal Data() As Byte) As Integer
        Dim appo_CRC As Integer = &HFFFF
        For appo_i As Integer = 0 To Data.Length - 1
            ' Each byte enters the low end and the register shifts right, which is why SendFrame
            ' sends the low byte of the result first.
            appo_CRC = appo_CRC Xor Data(appo_i)
            For appo_Bit As Integer = 1 To 8
                If (appo_CRC And 1) <> 0 Then
                    appo_CRC = (appo_CRC >> 1) Xor &HA001
                Else
                    appo_CRC = appo_CRC >> 1
                End If
            Next
        Next
        Return appo_CRC
    End Function

    Private Sub WriteFrameLog(ByVal Text As String, ByVal Frame() As Byte)
        ' BitConverter.ToString writes hyphen-separated hex, e.g. {1, 3} as "01-03"; an empty
        ' array adds nothing after the text.
        If Logging Then WriteLog(PathLogging, Text & " " & BitConverter.ToString(Frame))
    End Sub

End Class
