Imports System.Runtime.InteropServices

Module ModGen

#Region "VARIABILI GLOBALI"
    Public glUICulture As String = "EN"
    Public glCommPort As Integer
    Public glBaudRate As UPDFRW.enBaudRate = UPDFRW.enBaudRate.Baud_38400
    Public glProtocolMode As UPDFRW.enProtocolMode = UPDFRW.enProtocolMode.RTU
    Public glPathLogging As String = ""
    Public glPathCommonApplicationData As String = ""
    Public glLogging As Boolean = False
    Public glIPAddress As String = ""
    Public glIPPort As Integer              'porta TCP del mezzo LAN, usata da ModBusProt
    Public glMediaType As enMediaType = enMediaType.MediaCOM
    Public glXMLConf As cXMLConf            'configurazione dei dispositivi letta da ReadXMLConf
    Public glID_HW As String = ""
    Public glScreenSaverState As enScreenSaverState = enScreenSaverState.Undefined

    ''' <summary>
    ''' Serialises every WriteLog append, so concurrent callers do not collide on the log file.
    ''' </summary>
    Private glLockLog As New Object
#End Region

#Region "ENUM E STRUTTURE"
    ''' <summary>
    ''' Same values as ModBusProt.enDriverMediaType.
    ''' </summary>
    Public Enum enMediaType As Integer
        MediaCOM = 0
        MediaLan = 2
    End Enum

    Public Enum enScreenSaverState As Integer
        Undefined
        Active
        Disactive
    End Enum

    'un blocco contiguo del file HEX; minADD = &HFFFFFFFF indica un elemento non usato
    Public Structure structImageHEX
        Implements IComparable
        Public minADD As UInt32
        Public bData() As Byte

        ''' <summary>
        ''' Lets Array.Sort and List.Sort order blocks by start address; obj must be a
        ''' structImageHEX, or the cast throws.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return minADD.CompareTo(CType(obj, structImageHEX).minADD)
        End Function
    End Structure

    'indirizzi minimo e massimo dei dati del file HEX
    Public Structure structFRW
        ''' <summary>
        ''' Both bounds are inclusive: maxADD is the address of the last data byte, so the span
        ''' holds maxADD - minADD + 1 bytes.
        ''' </summary>
        Public minADD As UInt32
        Public maxADD As UInt32
    End Structure
#End Region

#Region "CONFIGURAZIONE XML"
    'legge il file XML: un elemento per classe, un attributo per membro
    Public Function ReadXMLConf(ByVal File As String, ByRef Msg As String) As Boolean
        Try
            Dim appo_Doc As New Xml.XmlDocument
            appo_Doc.Load(File)
            ' A document with any other root stops here with Msg set, and glXMLConf is left
            ' untouched.
            If appo_Doc.DocumentElement.Name <> "XMLConf" Then
                Msg = "File XML " & File & " is not a device configuration"
                Return False
            End If

            Dim appo_Conf As New cXMLConf
            ' Each Info_HW element becomes a cInfo_HW filled from its attributes; its Firmware
            ' children, and their FirmwareBootloaderVersion and WhiteBlocks children, are built
            ' the same way and attached to their parent.
            For Each appo_NodeHW As Xml.XmlElement In appo_Doc.DocumentElement.SelectNodes("Info_HW")
                Dim appo_HW As New cInfo_HW
                SetMembers(appo_HW, appo_NodeHW)
                For Each appo_NodeFRW As Xml.XmlElement In appo_NodeHW.SelectNodes("Firmware")
                    Dim appo_FRW As New cFirmware
                    SetMembers(appo_FRW, appo_NodeFRW)
                    For Each appo_Node As Xml.XmlElement In appo_NodeFRW.SelectNodes("FirmwareBootloaderVersion")
                        Dim appo_Ver As New cFirmwareBootloaderVersion
                        SetMembers(appo_Ver, appo_Node)
                        appo_FRW.FirmwareBootloaderVersions.Add(appo_Ver)
                    Next
                    For Each appo_Node As Xml.XmlElement In appo_NodeFRW.SelectNodes("WhiteBlocks")
                        Dim appo_WhiteBlock As New cWhiteBlocks
                        SetMembers(appo_WhiteBlock, appo_Node)
                        appo_FRW.WhiteBlocks.Add(appo_WhiteBlock)
                    Next
                    ' Firmwares are keyed by ID_FRW as text, so a second Firmware with the same
                    ' ID_FRW under one Info_HW throws and the whole read fails.
                    appo_HW.Firmwares.Add(appo_FRW.ID_FRW.ToString, appo_FRW)
                Next
                ' cXMLConf.Add keys by ID_HW and overwrites, so for a repeated ID_HW the last
                ' element wins.
                appo_Conf.Add(appo_HW)
            Next
            ' Replaced only after every element has been read, so a failed read keeps the previous
            ' configuration.
            glXMLConf = appo_Conf
            Return True
        Catch ex As Exception
            Msg = "Error reading file XML " & File & ": " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each attribute name must name a settable property of Obj; CallByName sets it by late
    ''' binding, converting the text to the property type, e.g. Retry_frame="3" becomes the Integer
    ''' 3; an unknown name or text that cannot be converted throws, and ReadXMLConf catches it.
    ''' </summary>
    Private Sub SetMembers(ByVal Obj As Object, ByVal Node As Xml.XmlElement)
        For Each appo_Attr As Xml.XmlAttribute In Node.Attributes
            CallByName(Obj, appo_Attr.Name, CallType.Let, appo_Attr.Value)
        Next
    End Sub

    'la voce per la versione di bootloader del dispositivo, Nothing se manca
    Public Function GetRightBootVersion(ByVal FirmwareBootloaderVersions As List(Of cFirmwareBootloaderVersion), ByVal Maj As Integer, ByVal Min As Integer, ByVal Build As Integer) As cFirmwareBootloaderVersion
        ' All three parts must match; with duplicate entries, List.Find returns the first in file
        ' order.
        Return FirmwareBootloaderVersions.Find(Function(appo_Ver) appo_Ver.Maj = Maj AndAlso appo_Ver.Min = Min AndAlso appo_Ver.Build = Build)
    End Function
#End Region

#Region "LOG E ATTESE"
    Public Sub Ins2Log(ByVal Msg As String)
        ' Takes folder and flag from the globals, while WriteLog takes its folder from the caller.
        If glLogging Then WriteLog(glPathLogging, Msg)
    End Sub

    Public Sub WriteLog(ByVal PathLogging As String, ByVal Msg As String)
        Try
            SyncLock glLockLog
                ' Lines go to UPDFRW.log in the given folder with a millisecond timestamp; an
                ' empty folder puts the file in the current directory.
                IO.File.AppendAllText(IO.Path.Combine(PathLogging, "UPDFRW.log"), Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & Msg & vbCrLf)
            End SyncLock
        Catch ex As Exception
            ' Write failures are only traced, so logging never stops communication or the upgrade.
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

    Public Sub WaitFor(ByVal Seconds As Integer)
        ' Timer counts seconds since midnight; the loop sleeps 10 ms and pumps Windows messages so
        ' a form stays responsive while waiting.
        Dim appo_TimeWaiting As Double = Timer
        Do Until Timer > appo_TimeWaiting + Seconds
            ' Example: started at 86399.5 with Seconds 2, Timer reads 0.3 after midnight, the
            ' start becomes -0.5, and the loop ends once Timer passes 1.5.
            If Timer < appo_TimeWaiting Then appo_TimeWaiting = appo_TimeWaiting - 86400    'mezzanotte: Timer riparte da 0
            Threading.Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

    'True se la porta COM<n> è presente; sotto Mono la porta "COM<n>" è un file della cartella corrente
    Public Function PortComIsPresent(ByVal CommPort As Integer) As Boolean
        Dim appo_Name As String = "COM" & CommPort
        Return IO.Ports.SerialPort.GetPortNames.Contains(appo_Name) OrElse IO.File.Exists(appo_Name)
    End Function
#End Region

#Region "SCREEN SAVER"
    ''' <summary>
    ''' Win32 SystemParametersInfo actions for reading and setting whether the screen saver is
    ''' enabled; the two SPIF flags write the change to the user profile and announce it to other
    ''' windows.
    ''' </summary>
    Private Const SPI_GETSCREENSAVEACTIVE As Integer = 16
    Private Const SPI_SETSCREENSAVEACTIVE As Integer = 17
    Private Const SPIF_UPDATEINIFILE As Integer = 1
    Private Const SPIF_SENDWININICHANGE As Integer = 2

    <DllImport("user32.dll")>
    Private Function SystemParametersInfo(ByVal uiAction As Integer, ByVal uiParam As Integer, ByRef pvParam As Integer, ByVal fWinIni As Integer) As Boolean
    End Function

    'senza l'API di Windows (Mono) lo stato è False e l'upgrade prosegue
    Public Function GetScreenSaverState() As Boolean
        Dim appo_Active As Integer = 0
        Try
            ' Both the call result and the returned flag must be true; a missing user32 lands in
            ' the Catch.
            Return SystemParametersInfo(SPI_GETSCREENSAVEACTIVE, 0, appo_Active, 0) AndAlso appo_Active <> 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function SetScreenSaverState(ByVal Active As Boolean, ByVal UpdateIniFile As Boolean) As Boolean
        Try
            ' With UpdateIniFile False no flag is passed, so the change is neither saved to the
            ' profile nor announced.
            Return SystemParametersInfo(SPI_SETSCREENSAVEACTIVE, If(Active, 1, 0), 0, If(UpdateIniFile, SPIF_UPDATEINIFILE Or SPIF_SENDWININICHANGE, 0))
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "FILE HEX"
    'legge un file Intel HEX: un structImageHEX per ogni blocco di indirizzi contigui
    Public Function MakeImageMultiFile(ByVal PathHEX As String, ByRef FRW As structFRW, ByRef ImageHEX() As structImageHEX, ByRef ContaRighe As Integer, ByRef Msg As String) As Boolean
        ' Bytes are kept by address in a sorted map, so records may come in any order, and a later
        ' record overwrites an earlier one at the same address.
        Dim appo_Memory As New SortedDictionary(Of UInt32, Byte)
        Dim appo_Base As UInt32 = 0
        ' Counts every line read, blank ones included, so the error message names the failing
        ' line.
        ContaRighe = 0
        Try
            For Each appo_Row As String In IO.File.ReadAllLines(PathHEX)
                ContaRighe += 1
                appo_Row = appo_Row.Trim
                If appo_Row = "" Then Continue For

                ':LLAAAATT[DD...]CC
                If Not appo_Row.StartsWith(":") OrElse appo_Row.Length < 11 OrElse appo_Row.Length Mod 2 = 0 Then Throw New FormatException("record not valid")
                ' A record is ":" plus pairs of hex digits, hence an odd length; 11 characters is
                ' the minimum for count, two address bytes, type and checksum; e.g. ":00000001FF"
                ' decodes into 5 bytes.
                Dim appo_Rec((appo_Row.Length - 1) \ 2 - 1) As Byte
                Dim appo_Sum As Integer = 0
                For appo_i As Integer = 0 To appo_Rec.Length - 1
                    appo_Rec(appo_i) = Convert.ToByte(appo_Row.Substring(1 + appo_i * 2, 2), 16)
                    appo_Sum += appo_Rec(appo_i)
                Next
                ' The count must equal the record size less the 4 header bytes and the checksum:
                ' count 16 needs 21 bytes.
                If appo_Rec(0) + 5 <> appo_Rec.Length Then Throw New FormatException("record length wrong")
                ' The sum of all bytes, checksum included, must be 0 modulo 256.
                If (appo_Sum And 255) <> 0 Then Throw New FormatException("checksum wrong")

                Select Case appo_Rec(3)
                    Case 0      'dati
                        ' Example: after a type 4 record carrying 08 00 the base is &H08000000, so
                        ' a data record at offset &H1000 starts at &H08001000.
                        Dim appo_Add As UInt32 = appo_Base + CUInt(appo_Rec(1) * 256 + appo_Rec(2))
                        For appo_i As Integer = 0 To appo_Rec(0) - 1
                            appo_Memory(appo_Add + CUInt(appo_i)) = appo_Rec(4 + appo_i)
                        Next
                    Case 1      'fine file
                        ' Lines after the end-of-file record are not read.
                        Exit For
                    Case 2      'indirizzo esteso di segmento
                        ' The segment base is the value times 16: &H1000 gives &H10000.
                        appo_Base = CUInt(appo_Rec(4) * 256 + appo_Rec(5)) * 16UI
                    Case 4      'indirizzo esteso lineare
                        appo_Base = CUInt(appo_Rec(4) * 256 + appo_Rec(5)) << 16
                    Case 3, 5   'indirizzo di partenza: non fa parte dell'immagine
                    Case Else
                        Throw New FormatException("record type not valid")
                End Select
            Next

            Dim appo_Blocks As New List(Of structImageHEX)
            Dim appo_Data As New List(Of Byte)
            ' A file without data records leaves the map empty, so Keys.First throws and the
            ' function returns False with the message.
            Dim appo_Start As UInt32 = appo_Memory.Keys.First
            ' A Long, so the address after &HFFFFFFFF does not overflow; starting equal to the
            ' first key keeps the first byte from closing an empty block.
            Dim appo_Next As Long = appo_Start
            For Each appo_Item As KeyValuePair(Of UInt32, Byte) In appo_Memory
                ' A gap closes the block: keys &H100, &H101 and &H200 give a 2-byte block at &H100
                ' and a 1-byte block at &H200.
                If appo_Item.Key <> appo_Next Then
                    appo_Blocks.Add(New structImageHEX With {.minADD = appo_Start, .bData = appo_Data.ToArray})
                    appo_Data.Clear()
                    appo_Start = appo_Item.Key
                End If
                appo_Data.Add(appo_Item.Value)
                appo_Next = CLng(appo_Item.Key) + 1
            Next
            ' The block still open is added only after the loop.
            appo_Blocks.Add(New structImageHEX With {.minADD = appo_Start, .bData = appo_Data.ToArray})

            ImageHEX = appo_Blocks.ToArray
            FRW.minADD = appo_Memory.Keys.First
            FRW.maxADD = appo_Memory.Keys.Last
            Return True
        Catch ex As Exception
            Msg = String.Format("File HEX {0} line {1}: {2}", PathHEX, ContaRighe, ex.Message)
            Return False
        End Try
    End Function

    'unisce i blocchi in una sola immagine, i vuoti riempiti con &HFF
    Public Function MakeSingleImage(ByVal FRW As structFRW, ByVal ImageHEX() As structImageHEX, ByRef SingleImage() As structImageHEX) As Boolean
        Try
            ' VB array bounds are inclusive, so the array has maxADD - minADD + 1 bytes, e.g.
            ' &H100 to &H200 gives 257; a span too large, or a block lying outside FRW, throws and
            ' returns False.
            Dim appo_Data(CInt(FRW.maxADD - FRW.minADD)) As Byte
            For appo_i As Integer = 0 To appo_Data.Length - 1
                appo_Data(appo_i) = &HFF
            Next
            For Each appo_Block As structImageHEX In ImageHEX
                ' Each block is copied over the &HFF fill at its offset from minADD, so only the
                ' gaps stay &HFF.
                Buffer.BlockCopy(appo_Block.bData, 0, appo_Data, CInt(appo_Block.minADD - FRW.minADD), appo_Block.bData.Length)
            Next
            SingleImage = {New structImageHEX With {.minADD = FRW.minADD, .bData = appo_Data}}
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

    'messaggio per un invio non riuscito, con il codice d'errore del dispositivo se la risposta lo porta
    Public Function GetERRFromenSendDataResult(ByVal Result As ModBusProt.enSendDataResult, ByVal InFrame() As Byte) As String
        Select Case Result
            Case ModBusProt.enSendDataResult.enReturnACK
                Return "OK"
            Case ModBusProt.enSendDataResult.enReturnNACK
                Dim appo_Msg As String = "Device answered with an error"
                ' Fits SendFrame's Answer, which has its CRC removed; with Nothing, the message
                ' carries no code.
                If InFrame IsNot Nothing Then
                    ' Index 1 is the function of a plain answer and index 9 that of a gateway
                    ' answer, with the code in the next byte; a gateway answer holds 102 at index
                    ' 1, whose bit 7 is clear, so it is not taken for an exception; e.g. {5, &H83,
                    ' 2} gives "code 2".
                    For Each appo_Fn As Integer In {1, 9}
                        If InFrame.Length > appo_Fn + 1 AndAlso (InFrame(appo_Fn) And &H80) <> 0 Then Return appo_Msg & " code " & InFrame(appo_Fn + 1)
                    Next
                End If
                Return appo_Msg
            Case ModBusProt.enSendDataResult.enReturnTimeout
                Return "No answer from device"
            Case ModBusProt.enSendDataResult.enReturnWrongAnswer
                Return "Wrong answer from device"
            ' Covers enReturnError and any other value.
            Case Else
                Return "Communication error"
        End Select
    End Function

End Module
