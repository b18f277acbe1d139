' STAND-IN: not the product. A stand-in for the device's bootloader, since no device can be had here.
' It listens on 127.0.0.1 at the port given and plays the device's side of what UPDFRW sends, from what it receives:
' - Modbus RTU frames of the HEX upgrade, direct or through the PowerBus gateway (9 bytes before the inner function):
'   CRC checked (a wrong one gets no answer), answered with their echo; data packets (101/3) checked for their counter
'   (the next one expected) and checksum, a wrong one refused with 229/19 and the last OK counter; their data is written
'   into a memory that starts erased (0xFF); closing boot mode (101/4) writes that memory to the file when the sum it
'   carries is that of the accepted packets' data, else refuses it (229/3) and writes nothing.
' - the old IME protocol of the S-record upgrade: the RESET frame (function 16, "RESET") and "E" (erase) answered "Y",
'   each S-record line "Y" when its checksum is right, "N" otherwise; S7, S8 or S9 write the memory to the file.
' Use: StubDevice <port> <file.bin> [--refuse N] [--usb]
'   --refuse N   refuses data packet N once, as a line fault would
'   --usb        closes the connection after answering a reset (101/5), as a USB serial port that goes on a reset
Imports System.Net
Imports System.Net.Sockets

Module Device
    Private lcFile As String
    Private lcRefuse As Integer = -1
    Private lcUsb As Boolean
    Private lcMemory As New Dictionary(Of Long, Byte)
    Private lcNextPack As Integer = 1
    Private lcPackets As Integer
    Private lcSum As Integer
    Private lcReset As Boolean

    Sub Main(ByVal Args() As String)
        lcFile = Args(1)
        Dim appo_i As Integer = Array.IndexOf(Args, "--refuse")
        If appo_i > 0 Then lcRefuse = CInt(Args(appo_i + 1))
        lcUsb = Args.Contains("--usb")

        Dim appo_Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        appo_Listener.Start()
        Console.WriteLine("device listening on 127.0.0.1:" & Args(0))
        Do
            Using appo_Client As TcpClient = appo_Listener.AcceptTcpClient()
                Serve(appo_Client.GetStream)
            End Using
        Loop
    End Sub

    'una trama per volta: finisce con il silenzio sulla linea
    Private Sub Serve(ByVal Stream As NetworkStream)
        Dim appo_Buf(4095) As Byte
        Try
            Do
                Dim appo_n As Integer = Stream.Read(appo_Buf, 0, appo_Buf.Length)
                If appo_n = 0 Then Exit Sub
                Dim appo_Frame As New List(Of Byte)(appo_Buf.Take(appo_n))
                Threading.Thread.Sleep(20)
                Do While Stream.DataAvailable
                    appo_n = Stream.Read(appo_Buf, 0, appo_Buf.Length)
                    appo_Frame.AddRange(appo_Buf.Take(appo_n))
                    Threading.Thread.Sleep(20)
                Loop

                lcReset = False
                Dim appo_Answer() As Byte = Nothing
                Try
                    appo_Answer = Answer(appo_Frame.ToArray)
                Catch ex As Exception
                    Console.WriteLine("frame not understood: " & BitConverter.ToString(appo_Frame.ToArray))
                End Try
                If appo_Answer IsNot Nothing Then Stream.Write(appo_Answer, 0, appo_Answer.Length)
                If lcReset AndAlso lcUsb Then
                    Console.WriteLine("reset: connection closed")
                    Exit Sub
                End If
            Loop
        Catch ex As Exception
            Console.WriteLine("connection: " & ex.Message)
        End Try
    End Sub

    Private Function Answer(ByVal Frame() As Byte) As Byte()
        If Frame.Length = 1 AndAlso Frame(0) = Asc("E") Then
            lcMemory.Clear()
            lcPackets = 0
            Console.WriteLine("erased")
            Return {CByte(Asc("Y"))}
        End If
        If CRC16(Frame) <> 0 Then
            If Frame(0) = Asc("S") Then Return {CByte(Asc(SRecord(Text.Encoding.ASCII.GetString(Frame))))}
            Console.WriteLine("CRC wrong: " & BitConverter.ToString(Frame))
            Return Nothing
        End If

        Dim appo_Frame() As Byte = Frame.Take(Frame.Length - 2).ToArray
        If appo_Frame(1) = 16 AndAlso Text.Encoding.ASCII.GetString(appo_Frame, 7, 5) = "RESET" Then
            Console.WriteLine("old IME reset: baud byte {0}, parity byte {1}, delay {2}", appo_Frame(12), appo_Frame(13), appo_Frame(14))
            Return {CByte(Asc("Y"))}
        End If
        Dim appo_Head As Integer = If(appo_Frame(1) = 102, 9, 1)
        Dim appo_Err() As Byte = Execute(appo_Frame.Skip(appo_Head).ToArray)
        If appo_Err Is Nothing Then Return Frame

        Dim appo_Out() As Byte = appo_Frame.Take(appo_Head).Concat(appo_Err).ToArray
        If appo_Head = 9 Then appo_Out(8) = CByte(appo_Err.Length)
        Dim appo_CRC As Integer = CRC16(appo_Out)
        Return appo_Out.Concat({CByte(appo_CRC And 255), CByte(appo_CRC >> 8)}).ToArray
    End Function

    '[funzione][sottocomando][...]: Nothing se eseguito (risposta eco), altrimenti la risposta di eccezione
    Private Function Execute(ByVal Cmd() As Byte) As Byte()
        If Cmd(0) <> 101 Then Return Nothing
        Select Case Cmd(1)
            Case 2
                lcMemory.Clear()
                lcNextPack = 1
                lcPackets = 0
                lcSum = 0
                Console.WriteLine("boot mode open: {0} packets announced", Cmd(2) * 256 + Cmd(3))
            Case 3
                Dim appo_Count As Integer = Cmd(2) * 256 + Cmd(3)
                Dim appo_n As Integer = Cmd(4)
                Dim appo_Chk As Integer = appo_n + Cmd(7) * 256 + Cmd(8) + Cmd(5) * 256 + Cmd(6)
                For appo_i As Integer = 9 To 8 + appo_n
                    appo_Chk += Cmd(appo_i)
                Next
                If appo_Count <> lcNextPack OrElse appo_Count = lcRefuse OrElse (appo_Chk And 65535) <> Cmd(9 + appo_n) * 256 + Cmd(10 + appo_n) Then
                    If appo_Count = lcRefuse Then lcRefuse = -1
                    Console.WriteLine("packet {0} refused, last OK {1}", appo_Count, lcNextPack - 1)
                    Return {229, 19, CByte((lcNextPack - 1) \ 256), CByte((lcNextPack - 1) And 255)}
                End If
                Dim appo_Add As Long = ((CLng(Cmd(5)) * 256 + Cmd(6)) * 256 + Cmd(7)) * 256 + Cmd(8)
                For appo_i As Integer = 0 To appo_n - 1
                    lcMemory(appo_Add + appo_i) = Cmd(9 + appo_i)
                    lcSum = (lcSum + Cmd(9 + appo_i)) And 65535
                Next
                lcNextPack += 1
                lcPackets += 1
            Case 4
                If Cmd(2) * 256 + Cmd(3) <> lcSum Then
                    Console.WriteLine("boot mode closed with sum {0}, data sum {1}: memory not written", Cmd(2) * 256 + Cmd(3), lcSum)
                    Return {229, 3}
                End If
                WriteMemory()
            Case 5
                Console.WriteLine("reset")
                lcReset = True
        End Select
        Return Nothing
    End Function

    'una riga S-record: "Y" se il checksum è giusto, "N" altrimenti
    Private Function SRecord(ByVal Line As String) As Char
        Dim appo_Rec((Line.Length - 2) \ 2 - 1) As Byte
        Try
            For appo_i As Integer = 0 To appo_Rec.Length - 1
                appo_Rec(appo_i) = Convert.ToByte(Line.Substring(2 + appo_i * 2, 2), 16)
            Next
        Catch ex As Exception
            appo_Rec = {0}
        End Try
        If Line.Length Mod 2 <> 0 OrElse appo_Rec(0) <> appo_Rec.Length - 1 OrElse (appo_Rec.Sum(Function(b) CInt(b)) And 255) <> 255 Then
            Console.WriteLine("line refused: " & Line)
            Return "N"c
        End If
        Select Case Line(1)
            Case "1"c, "2"c, "3"c
                Dim appo_AddLen As Integer = Val(Line(1)) + 1
                Dim appo_Add As Long = 0
                For appo_i As Integer = 1 To appo_AddLen
                    appo_Add = appo_Add * 256 + appo_Rec(appo_i)
                Next
                For appo_i As Integer = appo_AddLen + 1 To appo_Rec.Length - 2
                    lcMemory(appo_Add + appo_i - appo_AddLen - 1) = appo_Rec(appo_i)
                Next
                lcPackets += 1
            Case "7"c, "8"c, "9"c
                WriteMemory()
        End Select
        Return "Y"c
    End Function

    'la memoria dal più basso al più alto indirizzo scritto, il resto cancellato (0xFF)
    Private Sub WriteMemory()
        Dim appo_Min As Long = If(lcMemory.Count = 0, 0, lcMemory.Keys.Min)
        Dim appo_Data(If(lcMemory.Count = 0, -1, CInt(lcMemory.Keys.Max - appo_Min))) As Byte
        For appo_i As Integer = 0 To appo_Data.Length - 1
            appo_Data(appo_i) = &HFF
        Next
        For Each appo_Item As KeyValuePair(Of Long, Byte) In lcMemory
            appo_Data(CInt(appo_Item.Key - appo_Min)) = appo_Item.Value
        Next
        IO.File.WriteAllBytes(lcFile, appo_Data)
        Console.WriteLine("memory written to {0}: lowest address 0x{1:X8}, {2} bytes, {3} packets", lcFile, appo_Min, appo_Data.Length, lcPackets)
    End Sub

    Private Function CRC16(ByVal Data() As Byte) As Integer
        Dim appo_CRC As Integer = &HFFFF
        For Each appo_Byte As Byte In Data
            appo_CRC = appo_CRC Xor appo_Byte
            For appo_Bit As Integer = 1 To 8
                appo_CRC = If((appo_CRC And 1) <> 0, (appo_CRC >> 1) Xor &HA001, appo_CRC >> 1)
            Next
        Next
        Return appo_CRC
    End Function
End Module
