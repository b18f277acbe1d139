Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'A caller of UPDFRW as a program sets it up, the stand-in device on a free port, and an upgrade run to its end.
Public Class Harness
    Implements IDisposable

    ''' <summary>
    ''' Found once, from the output folder upward: the first ancestor folder that holds a NORTETRO
    ''' folder, which is where Devices.xml is read from.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' Each Harness gets a new temp folder for the image, the firmware files, the log and the
    ''' working data, so tests never share files.
    ''' </summary>
    Public ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
    Public ReadOnly Port As Integer
    Public ReadOnly DeviceOutput As New Text.StringBuilder
    Public WithEvents Upd As UPDFRW
    ''' <summary>
    ''' Traces holds each TraceActivity description and Progress holds each {CurrentPack, TotalPack}
    ''' pair, and both are locked on every add.
    ''' </summary>
    Public ReadOnly Traces As New List(Of String)
    Public ReadOnly Progress As New List(Of Integer())
    Public FinalResult As UPDFRW.enResultAction
    Public FinalText As String
    Private ReadOnly lcDevice As Process
    Private lcLink As String
    ''' <summary>
    ''' Run resets it, and only the TraceActivity handler sets it, when a result other than msgInfo
    ''' arrives.
    ''' </summary>
    Private ReadOnly lcDone As New Threading.ManualResetEvent(False)

    'DeviceArgs Nothing: no stand-in device
    Public Sub New(Optional ByVal DeviceArgs As String = "")
        ' Port 0 lets the system pick a free loopback port, and stopping the listener frees that
        ' number for the device process.
        Dim appo_Listener As New TcpListener(IPAddress.Loopback, 0)
        appo_Listener.Start()
        Port = CType(appo_Listener.LocalEndpoint, IPEndPoint).Port
        appo_Listener.Stop()
        If DeviceArgs IsNot Nothing Then
            Dim appo_Listening As New Threading.ManualResetEvent(False)
            ' The command line is the quoted StubDevice.exe path, the port, the quoted image path
            ' and then DeviceArgs; UseShellExecute must be off for output redirection to work.
            lcDevice = New Process With {.StartInfo = New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" {3}",
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StubDevice.exe"), Port, ImagePath, DeviceArgs)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}}
            AddHandler lcDevice.OutputDataReceived, Sub(s, e)
                                                        SyncLock DeviceOutput
                                                            DeviceOutput.AppendLine(e.Data)
                                                        End SyncLock
                                                        appo_Listening.Set()
                                                    End Sub
            lcDevice.Start()
            lcDevice.BeginOutputReadLine()
            ' The first output line is taken as the sign that the device is up, and lines are read
            ' only after Start and BeginOutputReadLine.
            Assert.True(appo_Listening.WaitOne(20000), "stand-in device did not start")
        End If
        Upd = New UPDFRW With {.UICulture = "EN", .MediaType = UPDFRW.enMediaType.MediaLan, .CommPort = 0,
            .IPAddress = "127.0.0.1", .IPPortModBus = Port, .BaudRate = UPDFRW.enBaudRate.Baud_38400,
            .FileXMLConf = Path.Combine(Root, "NORTETRO", "conf", "Devices.xml"),
            .PathLogging = Work, .PathCommonApplicationData = Work, .Logging = True}
    End Sub

    ''' <summary>
    ''' Trailing separators are trimmed because GetDirectoryName of bin/Debug/ returns bin/Debug
    ''' itself, which would loop forever; once trimmed, it returns bin.
    ''' </summary>
    Private Shared Function FindRoot(ByVal Dir As String) As String
        Do Until Directory.Exists(Path.Combine(Dir, "NORTETRO"))
            Dir = Path.GetDirectoryName(Dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Dir
    End Function

    Public ReadOnly Property ImagePath As String
        Get
            Return Path.Combine(Work, "image.bin")
        End Get
    End Property

    ''' <summary>
    ''' File.ReadAllText throws if UPDFRW.log has not yet been written to Work.
    ''' </summary>
    Public ReadOnly Property Log As String
        Get
            Return File.ReadAllText(Path.Combine(Work, "UPDFRW.log"))
        End Get
    End Property

    'starts an upgrade, which must start, and waits for its end
    Public Sub Run(ByVal Start As Func(Of UPDFRW, UPDFRW.enRunActionResult), Optional ByVal WithInit As Boolean = True)
        ' It is reset first, so a signal left by an earlier run does not end the wait at once.
        lcDone.Reset()
        If WithInit Then Assert.Equal(UPDFRW.enInit.Success, Upd.Init())
        Assert.Equal(UPDFRW.enRunActionResult.Success, Start(Upd))
        Assert.True(lcDone.WaitOne(120000), "the upgrade did not end")
    End Sub

    ''' <summary>
    ''' Any result other than msgInfo counts as the end of the run: it is stored and it releases
    ''' Run.
    ''' </summary>
    Private Sub Upd_TraceActivity(ByVal Description As String, ByVal Result As UPDFRW.enResultAction) Handles Upd.TraceActivity
        SyncLock Traces
            Traces.Add(Description)
        End SyncLock
        If Result <> UPDFRW.enResultAction.msgInfo Then
            FinalResult = Result
            FinalText = Description
            lcDone.Set()
        End If
    End Sub

    Private Sub Upd_ProgressPackUpgrade(ByVal CurrentPack As Integer, ByVal TotalPack As Integer) Handles Upd.ProgressPackUpgrade
        SyncLock Progress
            Progress.Add({CurrentPack, TotalPack})
        End SyncLock
    End Sub

    'Intel HEX: a block a linear address, 16 bytes a data record
    Public Function WriteHex(ByVal ParamArray Blocks() As KeyValuePair(Of Integer, Byte())) As String
        ' Each block gets a type 4 record with the upper 16 bits of its address, then data records
        ' of up to 16 bytes with the lower 16 bits; for example, 40 bytes at &H200 give records at
        ' &H200, &H210 and &H220 holding 16, 16 and 8 bytes.
        Dim appo_Lines As New List(Of String)
        For Each appo_Block In Blocks
            appo_Lines.Add(Record(4, 0, {CByte(appo_Block.Key >> 24), CByte((appo_Block.Key >> 16) And 255)}))
            For appo_i As Integer = 0 To appo_Block.Value.Length - 1 Step 16
                appo_Lines.Add(Record(0, (appo_Block.Key + appo_i) And &HFFFF, appo_Block.Value.Skip(appo_i).Take(16).ToArray))
            Next
        Next
        appo_Lines.Add(Record(1, 0, {}))
        Return WriteFile("firmware.hex", appo_Lines)
    End Function

    Public Shared Function Record(ByVal Type As Integer, ByVal Address As Integer, ByVal Data() As Byte) As String
        Dim appo_Bytes() As Byte = {CByte(Data.Length), CByte(Address >> 8), CByte(Address And 255), CByte(Type)}.Concat(Data).ToArray
        ' The checksum is the two's complement of the byte sum: the end record 00 00 00 01 sums to
        ' 1, which gives FF, so the line is :00000001FF.
        Return ":" & BitConverter.ToString(appo_Bytes).Replace("-", "") & (-appo_Bytes.Sum(Function(b) CInt(b)) And 255).ToString("X2")
    End Function

    'Motorola S-record: S0, S1 lines of 16 bytes from Address, S9
    Public Function WriteMot(ByVal Address As Integer, ByVal Data() As Byte) As String
        ' 64 bytes give S0, four S1 lines and S9, so six lines in all.
        Dim appo_Lines As New List(Of String) From {SRecord(0, 0, Text.Encoding.ASCII.GetBytes("test"))}
        For appo_i As Integer = 0 To Data.Length - 1 Step 16
            appo_Lines.Add(SRecord(1, Address + appo_i, Data.Skip(appo_i).Take(16).ToArray))
        Next
        appo_Lines.Add(SRecord(9, Address, {}))
        Return WriteFile("firmware.mot", appo_Lines)
    End Function

    Public Shared Function SRecord(ByVal Type As Integer, ByVal Address As Integer, ByVal Data() As Byte) As String
        ' The count adds 3 for the two address bytes and the checksum, and the checksum is 255
        ' minus the low byte of the sum; so S9 at &H1000 sums 03+10+00 = &H13 and ends in EC.
        Dim appo_Bytes() As Byte = {CByte(Data.Length + 3), CByte(Address >> 8), CByte(Address And 255)}.Concat(Data).ToArray
        Return "S" & Type & BitConverter.ToString(appo_Bytes).Replace("-", "") & (255 - (appo_Bytes.Sum(Function(b) CInt(b)) And 255)).ToString("X2")
    End Function

    Private Function WriteFile(ByVal Name As String, ByVal Lines As List(Of String)) As String
        File.WriteAllLines(Path.Combine(Work, Name), Lines)
        Return Path.Combine(Work, Name)
    End Function

    Public Shared Function Bytes(ByVal Count As Integer, ByVal Seed As Integer) As Byte()
        ' Byte i is (i * 7 + Seed) And 255, so Bytes(3, 1) is 1, 8, 15.
        Return Enumerable.Range(0, Count).Select(Function(i) CByte((i * 7 + Seed) And 255)).ToArray
    End Function

    'the image as the device holds it: erased (0xFF) where nothing was written
    Public Shared Function Erased(ByVal Length As Integer, ByVal ParamArray Blocks() As KeyValuePair(Of Integer, Byte())) As Byte()
        ' Erased(&H240, Block1, Block2) holds the blocks at bytes 0-99 and 512-551 and 255
        ' everywhere else; a block that reaches past Length makes CopyTo throw.
        Dim appo_Image As Byte() = Enumerable.Repeat(CByte(255), Length).ToArray
        For Each appo_Block In Blocks
            appo_Block.Value.CopyTo(appo_Image, appo_Block.Key)
        Next
        Return appo_Image
    End Function

    'MediaCOM on COM<n> of the current folder: socat, started again each time it ends, links it to the stand-in device
    Public Sub SerialPort(ByVal CommPort As Integer)
        lcLink = "link=COM" & CommPort & ","
        ' socat links a pty as COMn in the current folder to the device port; the trailing comma
        ' in lcLink joins socat's option list, and the loop recreates the link whenever either
        ' side closes.
        Process.Start("bash", String.Format("-c ""while :; do socat pty,{0}raw,echo=0 tcp:127.0.0.1:{1}; sleep 0.2; done""", lcLink, Port))
        Upd.MediaType = UPDFRW.enMediaType.MediaCOM
        Upd.CommPort = CommPort
        Threading.SpinWait.SpinUntil(Function() File.Exists("COM" & CommPort), 10000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' pkill -f matches the command lines of both the bash loop and socat, since both contain
        ' lcLink.
        If lcDevice IsNot Nothing Then lcDevice.Kill()
        If lcLink IsNot Nothing Then Process.Start("pkill", "-f " & lcLink).WaitForExit()
    End Sub
End Class
