Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports BTCrypt
Imports System.ComponentModel

''' <summary>
''' The ComClass attribute exposes this class to COM under the three identifiers declared just
''' below. COM callers reach only the public properties, the public methods and the two public
''' events. Everything else here stays internal to .NET.
''' </summary>
<ComClass(UPDFRW.ClassId, UPDFRW.InterfaceId, UPDFRW.EventsId)> _
Public Class UPDFRW


#Region "COSTANTI PUBBLICHE"
    ''' <summary>
    ''' These are the class, interface and events identifiers that the ComClass attribute registers.
    ''' Changing any of them gives COM clients a different type, so callers that are already
    ''' registered stop finding it.
    ''' </summary>
    Public Const ClassId As String = "D6952581-410A-49c7-8E3E-DE51E07BC709"
    Public Const InterfaceId As String = "EF4B8CC8-96D5-4230-816E-7A713DE86970"
    Public Const EventsId As String = "8AC38F5A-A115-488e-9BFF-8DC2FBE80E6C"
#End Region

#Region "PROPRIETA"
    ''' <summary>
    ''' This is the worker that runs SendHEX or SendMOT off the caller's thread. WithEvents lets the
    ''' Handles clauses below attach DoWork, ProgressChanged and RunWorkerCompleted. Only Init
    ''' creates it, so Init has to run before either RunAction method. Otherwise RunWorkerAsync is
    ''' called on Nothing, the exception is caught, and the call returns ErrorGeneric.
    ''' </summary>
    Private WithEvents lcBackgroundWorker As BackgroundWorker
    ''' <summary>
    ''' This is the cancel flag shared between threads. StopUpgrade sets it from the caller's
    ''' thread. The packet and line loops in the worker poll it, and so do LocalWaitFor and
    ''' RunWorkerCompleted. The RunAction methods clear it just before starting the worker, so a
    ''' stop requested earlier does not cancel a new run.
    ''' </summary>
    Private lcAbort As Boolean = False
    ''' <summary>
    ''' This is the protocol driver for the current run. A RunAction method replaces it each time,
    ''' after calling CleanUp on the previous one. The worker methods then use it to open the port,
    ''' send frames and release the port.
    ''' </summary>
    Private lcProt As ModBusProt
    ''' <summary>
    ''' This value is copied from the selected hardware entry in RunActionWithBooloaderVersion.
    ''' RunWorkerCompleted reads it afterwards and, after a successful upgrade, pauses this many
    ''' seconds before reporting the final result. RunActionOldDeviceIME does not set it, so an
    ''' old-device run uses whatever value the last HEX run left.
    ''' </summary>
    Private lcTimeout_resetFW As Integer
    ''' <summary>
    ''' The serial parity and stop bits are held per instance. By contrast, port number, baud rate,
    ''' media type and the other settings live in module-level gl variables that other modules
    ''' share.
    ''' </summary>
    Private lcParity As enParity = enParity.None
    Private lcStopBit As Integer = 1
#End Region


#Region "INTERFACE"


    ''' <summary>
    ''' This property reads and writes a shared module variable, so every instance sees the same
    ''' culture. Init and the worker's DoWork both apply it to their own thread and fall back to
    ''' "EN" when the name is not accepted.
    ''' </summary>
    Public Property UICulture As String
        Get
            Return glUICulture
        End Get
        Set(value As String)
            glUICulture = value
        End Set
    End Property

    ''' <summary>
    ''' This is the serial port number, stored in a shared module variable. Init rejects values
    ''' below 1, but only when the media type is MediaCOM. SendHEX also polls this number while it
    ''' waits for the port to disappear and reappear.
    ''' </summary>
    Public Property CommPort As Integer
        Get
            Return glCommPort
        End Get
        Set(ByVal value As Integer)
            glCommPort = value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as the enum, and its numeric value is the real bit rate.
    ''' CInt(glBaudRate) therefore passes, for example, 38400 straight to InitCOM.
    ''' </summary>
    Public Property BaudRate As enBaudRate
        Get
            Return glBaudRate
        End Get
        Set(ByVal value As enBaudRate)
            glBaudRate = value
            ' A zero value is not a member of enBaudRate, so it is replaced by 38400. Any other
            ' value, valid or not, is kept as given.
            If glBaudRate = 0 Then glBaudRate = enBaudRate.Baud_38400
        End Set
    End Property

    ''' <summary>
    ''' This is the parity applied when the port is opened for HEX runs and for the first step of a
    ''' MOT run. SendMOT maps it again before it reopens the port.
    ''' </summary>
    Public Property Parity As enParity
        Get
            Return lcParity
        End Get
        Set(ByVal value As enParity)
            lcParity = value
            ' None is already zero, so this line leaves a zero value as None and changes nothing
            ' else.
            If lcParity = 0 Then lcParity = enParity.None
        End Set
    End Property

    ''' <summary>
    ''' The stop bits are copied into each new ModBusProt instance when a RunAction method builds
    ''' it. Changing the value during a run has no effect until the next run.
    ''' </summary>
    Public Property StopBit As Integer
        Get
            Return lcStopBit
        End Get
        Set(ByVal value As Integer)
            lcStopBit = value
        End Set
    End Property


    ''' <summary>
    ''' RTU is the only member, with value 1. A zero value is replaced by RTU so that the cast to
    ''' cInfo_HW.enCommModality never receives zero from this setter.
    ''' </summary>
    Public Property ProtocolMode As enProtocolMode
        Get
            Return glProtocolMode
        End Get
        Set(ByVal value As enProtocolMode)
            glProtocolMode = value
            ' This replaces only zero. Other unlisted integers are stored unchanged.
            If glProtocolMode = 0 Then glProtocolMode = enProtocolMode.RTU
        End Set
    End Property

    Private lcFileXMLConf As String = ""
    ''' <summary>
    ''' This is the path of the XML configuration. Init checks that the file exists and then loads
    ''' it through ModGen.ReadXMLConf, which fills the hardware and firmware tables that both
    ''' RunAction methods look up.
    ''' </summary>
    Public Property FileXMLConf As String
        Get
            Return lcFileXMLConf
        End Get
        Set(ByVal value As String)
            lcFileXMLConf = value
        End Set
    End Property

    ''' <summary>
    ''' This is the log folder, kept in a shared variable. It is checked by Init only when Logging
    ''' is True, and it is handed to every new ModBusProt instance.
    ''' </summary>
    Public Property PathLogging As String
        Get
            Return glPathLogging
        End Get
        Set(ByVal value As String)
            glPathLogging = value
        End Set
    End Property

    ''' <summary>
    ''' This is a shared working folder. Init fails with ErrorPathWorking when the folder does not
    ''' exist, whatever the media type.
    ''' </summary>
    Public Property PathCommonApplicationData As String
        Get
            Return glPathCommonApplicationData
        End Get
        Set(ByVal value As String)
            glPathCommonApplicationData = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is copied into each new ModBusProt and decides whether Init requires the log
    ''' folder to exist.
    ''' </summary>
    Public Property Logging As Boolean
        Get
            Return glLogging
        End Get
        Set(ByVal value As Boolean)
            glLogging = value
        End Set
    End Property


    ''' <summary>
    ''' This is the network address handed to ModBusProt. Init requires it to be non-empty only when
    ''' MediaType is MediaLan.
    ''' </summary>
    Public Property IPAddress As String
        Get
            Return glIPAddress
        End Get
        Set(ByVal value As String)
            glIPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' The public enum and ModGen.enMediaType are converted by numeric value in both directions.
    ''' The two enums must therefore keep the same numbers, MediaCOM 0 and MediaLan 2.
    ''' </summary>
    Public Property MediaType As enMediaType
        Get
            Return CType(glMediaType, enMediaType)
        End Get
        Set(ByVal value As enMediaType)
            ' The value is stored in the shared variable. Later, each RunAction method casts it
            ' once more, to ModBusProt.enDriverMediaType.
            glMediaType = CType(value, ModGen.enMediaType)
        End Set
    End Property

    ''' <summary>
    ''' This is the network port for Modbus over LAN. It is stored in the shared glIPPort variable
    ''' and is not read anywhere else in this class.
    ''' </summary>
    Public Property IPPortModBus As Integer
        Get
            Return glIPPort
        End Get
        Set(ByVal value As Integer)
            glIPPort = value
        End Set
    End Property

    ''' <summary>
    ''' The settings are validated, the XML configuration is loaded, and a fresh worker is prepared.
    ''' Each failed check overwrites the result, so the last failing check is the one returned. For
    ''' example, a missing log folder together with a missing XML file returns ErrorFileXMLNotExist.
    ''' The worker is created even when a check fails, so a caller must test the return value
    ''' itself. Any exception becomes GeneralError, which is 100, and its message is logged.
    ''' </summary>
    Public Function Init() As enInit
        Dim appo_Ret As enInit = enInit.Success
        'primo controllo se cultura non esiste utilizzo EN
        Try
            Try
                ' The culture is applied to the calling thread only. An unknown culture name
                ' throws, and "EN" is used in its place.
                My.Application.ChangeUICulture(glUICulture)
            Catch ex As Exception
                My.Application.ChangeUICulture("EN")
            End Try


            'commPort
            If MediaType = enMediaType.MediaCOM Then
                ' Port numbers start at 1, so zero or a negative number is refused for serial
                ' media. LAN media skips this check.
                If glCommPort < 1 Then
                    appo_Ret = enInit.ComPortError
                End If
            End If

            Dim appo_bRet As Boolean


            'pathLogging
            appo_bRet = IO.Directory.Exists(glPathLogging)
            ' A missing log folder matters only when logging is switched on.
            If Not appo_bRet And glLogging Then
                appo_Ret = enInit.ErrorPathLogging
            End If

            'applicationData
            appo_bRet = IO.Directory.Exists(glPathCommonApplicationData)
            ' The working folder is required in every configuration.
            If Not appo_bRet Then
                appo_Ret = enInit.ErrorPathWorking
            End If


            'File XML
            appo_bRet = IO.File.Exists(FileXMLConf)
            ' This leaves appo_bRet False when the file is missing. The read step below relies on
            ' that flag.
            If Not appo_bRet Then
                appo_Ret = enInit.ErrorFileXMLNotExist
            End If

            'IPAddress
            If MediaType = enMediaType.MediaLan Then
                ' Only an empty string is rejected; the address is not parsed here.
                If glIPAddress = "" Then
                    appo_Ret = enInit.ErrorWrongIPAddress
                End If
            End If


            Dim appo_Msg As String = ""
            ' OrElse short-circuits, so a missing file skips the read and keeps
            ' ErrorFileXMLNotExist. Only an existing file that ReadXMLConf rejects reaches
            ' ErrorDuringReadFIleXML, and the reader's message is logged with it.
            appo_bRet = Not appo_bRet OrElse ModGen.ReadXMLConf(FileXMLConf, appo_Msg)   'file mancante: resta ErrorFileXMLNotExist
            If Not appo_bRet Then
                Ins2Log(appo_Msg)
                appo_Ret = enInit.ErrorDuringReadFIleXML
            End If


            ' A new worker replaces any earlier one, with progress reporting and cancellation
            ' support turned on. Calling Init again while a run is active detaches the handlers
            ' from the running worker, because the WithEvents field now points elsewhere.
            lcBackgroundWorker = New BackgroundWorker
            lcBackgroundWorker.WorkerReportsProgress = True
            lcBackgroundWorker.WorkerSupportsCancellation = True
            lcAbort = False

        Catch ex As Exception
            appo_Ret = enInit.GeneralError
            Ins2Log(ex.Message)
        End Try
        ' Assigning to the function name sets the value returned when the function ends.
        Init = appo_Ret
    End Function

    ''' <summary>
    ''' This only raises the shared flag and always returns True. The worker stops at its next poll
    ''' point: the start of a HEX block or packet, the end of a MOT line, or inside LocalWaitFor.
    ''' RunWorkerCompleted then reports the run as aborted by the user.
    ''' </summary>
    Public Function StopUpgrade() As Boolean
        lcAbort = True

        StopUpgrade = True

    End Function


    ''' <summary>
    ''' "NOVER" is the sentinel string that tells the longer overload to skip bootloader-version
    ''' parsing and to take the first bootloader entry of the firmware.
    ''' </summary>
    Public Function RunAction(ByVal ID_FRW As Integer, ByVal CurrentAppVersion As String, ByVal PathHEX As String, ByVal ObjectCode As Integer, ByVal InterfaceAddress As Integer, ByVal DeviceAddress As Integer) As enRunActionResult
        Return RunActionWithBooloaderVersion(ID_FRW, CurrentAppVersion, "NOVER", PathHEX, ObjectCode, InterfaceAddress, DeviceAddress)    'NOVER indica che non effettuo nessun controllo sulla versione del bootloader
    End Function
    ''' <summary>
    ''' This starts a HEX or multi-file upgrade. First it resolves the hardware and the firmware
    ''' from the loaded XML by ObjectCode and ID_FRW, and parses the version strings. Next it tests
    ''' that the port opens and builds the memory image. It then fills a structFRWCore and hands it
    ''' to the worker. The method returns as soon as the worker is started, and the outcome arrives
    ''' later through TraceActivity from RunWorkerCompleted. Validation failures return their
    ''' specific enRunActionResult without starting anything.
    ''' </summary>
    Public Function RunActionWithBooloaderVersion(ByVal ID_FRW As Integer, ByVal CurrentAppVersion As String, ByVal CurrentBootLoaderVersion As String, ByVal PathHEX As String, ByVal ObjectCode As Integer, ByVal InterfaceAddress As Integer, ByVal DeviceAddress As Integer) As enRunActionResult
        Try
            Dim appo_VersionDevice(2) As Integer
            Dim appo_VersionBootloaderDevice(2) As Integer

            Dim appo_Val As Integer
            Dim appo_Msg As String = ""

            'La versione deve arrivare sempre nel formato Maj.Min.Build anche se la Minor e la Build non esistono
            Dim appo_VersionArray() As String
            Dim appo_VersionBootloaderArray() As String

            ' This sets a shared module variable. SendHEX later reads the same hardware entry
            ' through glID_HW, so the value must stay unchanged until the worker finishes.
            glID_HW = ObjectCode.ToString
            Dim appo_HW As cInfo_HW = glXMLConf.Info_HWs(glID_HW)
            If appo_HW IsNot Nothing Then
                ' The value is kept in an instance field because RunWorkerCompleted needs it after
                ' the worker has finished.
                lcTimeout_resetFW = glXMLConf.Info_HWs(glID_HW).Timeout_resetFW
                ' This writes the interface address into the shared hardware entry. Every frame in
                ' SendHEX takes its leading byte, or its gateway address, from this entry.
                appo_HW.AddressAction = InterfaceAddress
                Dim appo_IDFirmware As String = ID_FRW.ToString
                Dim appo_FRW As cFirmware = Nothing
                ' The item lookup may throw for an unknown key. That exception is swallowed so
                ' that the Nothing check below turns it into ErrorID_FRW.
                Try
                    appo_FRW = appo_HW.Firmwares.Item(appo_IDFirmware)
                Catch ex As Exception

                End Try
                If IsNothing(appo_FRW) Then
                    appo_Msg = "ID_FRW wrong"
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorID_FRW
                End If

                ' Exactly three dot-separated parts are required. "1.2.3" gives 1, 2 and 3, while
                ' "1.2" is rejected. Val converts non-numeric parts to 0, so "1.x.3" gives 1, 0
                ' and 3.
                appo_VersionArray = CurrentAppVersion.Split(".")
                If appo_VersionArray.Length = 3 Then
                    'Maj
                    appo_VersionDevice(0) = Val(appo_VersionArray(0))
                    'Min
                    appo_VersionDevice(1) = Val(appo_VersionArray(1))
                    'Build
                    appo_VersionDevice(2) = Val(appo_VersionArray(2))
                Else
                    appo_Msg = "Version wrong"
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorVersionWrong
                End If

                'Ottiene la corretta versione di BOOT
                If CurrentBootLoaderVersion = "NOVER" Then
                    'non serve una versione del bootloader, quindi non controllo
                Else
                    ' The bootloader version follows the same three-part rule. It is used only
                    ' when the firmware lists more than one bootloader entry.
                    appo_VersionBootloaderArray = CurrentBootLoaderVersion.Split(".")
                    If appo_VersionBootloaderArray.Length = 3 Then
                        'Maj
                        appo_VersionBootloaderDevice(0) = Val(appo_VersionBootloaderArray(0))
                        'Min
                        appo_VersionBootloaderDevice(1) = Val(appo_VersionBootloaderArray(1))
                        'Build
                        appo_VersionBootloaderDevice(2) = Val(appo_VersionBootloaderArray(2))
                    Else
                        appo_Msg = "Version bootloader wrong"
                        Ins2Log(appo_Msg)
                        Return enRunActionResult.ErrorBootLoaderVersionWrong
                    End If
                End If

                ' Any driver left from a previous run is released before the next one is built, so
                ' the port is not held twice.
                If lcProt IsNot Nothing Then
                    lcProt.CleanUp()
                End If
                ' A new driver is built from the current property values. A property changed after
                ' this point does not reach the running upgrade.
                lcProt = New ModBusProt
                lcProt.MediaType = CType(glMediaType, ModBusProt.enDriverMediaType)
                lcProt.PathLogging = glPathLogging
                ' The retry count comes from the hardware entry, whereas RunActionOldDeviceIME
                ' fixes it at 1.
                lcProt.Retry = appo_HW.Retry_frame
                lcProt.Logging = glLogging
                lcProt.IpAddress = glIPAddress
                lcProt.StopBit = lcStopBit


                ' The port is opened only as a check here. InitCOM returns an Integer status, and
                ' zero is treated as failure, with the driver's message logged.
                appo_Val = lcProt.InitCOM(glCommPort, CInt(glBaudRate), lcParity, CType(glProtocolMode, cInfo_HW.enCommModality), appo_Msg)
                If appo_Val = False Then
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorComNotOpen
                End If

                ' The port that was just opened is held for four seconds, released, and left idle
                ' for two more. SendHEX reopens it later on the worker thread through OpenComm.
                Threading.Thread.Sleep(4000)
                lcProt.CleanUp()
                Threading.Thread.Sleep(2000)


                appo_Msg = "Start ActionUpgrade"
                Ins2Log(appo_Msg)

                'qui admin gestich Screen saver
                If glScreenSaverState = enScreenSaverState.Undefined Then
                    ' The screensaver state is captured once per process, while the shared state
                    ' is still Undefined. If the screensaver was on, it is switched off and the
                    ' state is recorded as Active. RunWorkerCompleted switches it back on only in
                    ' that case.
                    appo_Msg = "Gestione screensaver"
                    Ins2Log(appo_Msg)

                    Dim appo_stateScreenSaver As Boolean = GetScreenSaverState()
                    If appo_stateScreenSaver Then
                        appo_Msg = "Gestione screensaver attivo"
                        Ins2Log(appo_Msg)

                        glScreenSaverState = enScreenSaverState.Active
                        appo_stateScreenSaver = SetScreenSaverState(False, False)
                        appo_Msg = "Disattivazione screensaver:" & appo_stateScreenSaver
                        Ins2Log(appo_Msg)

                    Else
                        appo_Msg = "Gestione screensaver disattivo"
                        Ins2Log(appo_Msg)

                        glScreenSaverState = enScreenSaverState.Disactive
                    End If
                End If


                Dim appo_ContaRighe As Integer
                Dim appo_StructImageHEX_Multifile() As structImageHEX = Nothing
                Dim appo_StructImageHEX() As structImageHEX = Nothing
                Dim appo_strFRWToMakes(0) As structFRW

                ' When IME_DEVICE is 1, the HEX path is built as a multi-file image first.
                If glXMLConf.Info_HWs(glID_HW).IME_DEVICE = 1 Then
                    appo_Val = MakeImageMultiFile(PathHEX, appo_strFRWToMakes(0), appo_StructImageHEX_Multifile, appo_ContaRighe, appo_Msg)
                    'un errore dovuto a numero max di packfrl è riportato e lo gestisco come m-file
                    If appo_Val = -1 Then
                        ' A result of -1 from MakeImageMultiFile triggers a merge of the
                        ' multi-file blocks into appo_StructImageHEX through MakeSingleImage. The
                        ' merge result then becomes the status that is tested.
                        appo_Val = MakeSingleImage(appo_strFRWToMakes(0), appo_StructImageHEX_Multifile, appo_StructImageHEX)
                    End If
                Else
                    appo_Val = MakeImageMultiFile(PathHEX, appo_strFRWToMakes(0), appo_StructImageHEX_Multifile, appo_ContaRighe, appo_Msg)
                    ' Without the IME flag, the multi-file blocks are used directly as the image.
                    appo_StructImageHEX = appo_StructImageHEX_Multifile
                End If
                If appo_Val = False Then
                    Return enRunActionResult.ErrorComNotOpen
                End If
                ' The blocks are put in the order that the structImageHEX comparison defines.
                ' SendHEX sends them in array order, and packet counters run on across blocks in
                ' that same order.
                Array.Sort(appo_StructImageHEX)

                Dim appo_FRWCore As New structFRWCore
                appo_FRWCore.CodeObject = ObjectCode
                appo_FRWCore.EMSFAddress = DeviceAddress
                appo_FRWCore.EMSFDeviceCode = ObjectCode
                ' Without a bootloader version, the first bootloader entry supplies EVO and the
                ' dynamic-frame flag.
                If CurrentBootLoaderVersion = "NOVER" Then
                    'prendo il primo
                    appo_FRWCore.EVO = appo_FRW.FirmwareBootloaderVersions(0).EVO
                    appo_FRWCore.ENABLEDFRAMEDYNAMIC = appo_FRW.FirmwareBootloaderVersions(0).ENABLEDFRAMEDYNAMIC
                Else
                    'prendo il primo o mi conformo? 
                    If appo_FRW.FirmwareBootloaderVersions.Count = 1 Then
                        appo_FRWCore.EVO = appo_FRW.FirmwareBootloaderVersions(0).EVO
                        appo_FRWCore.ENABLEDFRAMEDYNAMIC = appo_FRW.FirmwareBootloaderVersions(0).ENABLEDFRAMEDYNAMIC
                    Else
                        'guardo qual è la versione di Boot giusta
                        Dim appo_FWBootloaderVer As cFirmwareBootloaderVersion = Nothing
                        ' With several entries, GetRightBootVersion picks one by the parsed major,
                        ' minor and build numbers. If it returns Nothing, EVO and
                        ' ENABLEDFRAMEDYNAMIC keep their default 0. SendHEX then skips the reset
                        ' step and uses fixed frame sizes (32 bytes unless the hardware entry has
                        ' IME_DEVICE set to 1).
                        appo_FWBootloaderVer = GetRightBootVersion(appo_FRW.FirmwareBootloaderVersions, appo_VersionBootloaderDevice(0), appo_VersionBootloaderDevice(1), appo_VersionBootloaderDevice(2))
                        If appo_FWBootloaderVer IsNot Nothing Then
                            appo_FRWCore.EVO = appo_FWBootloaderVer.EVO
                            appo_FRWCore.ENABLEDFRAMEDYNAMIC = appo_FWBootloaderVer.ENABLEDFRAMEDYNAMIC
                        End If
                    End If
                End If

                appo_FRWCore.Firmware = appo_FRW
                appo_FRWCore.Filler = appo_FRW.Filler
                appo_FRWCore.ID_HW = glID_HW   'per ora ipotizzo che sia sempre lo stesso glID_HW
                appo_FRWCore.ID_FRW = ID_FRW
                ' POWERBUS equal to 1 makes SendHEX wrap every frame through MakeGatewayFrame
                ' instead of sending it directly.
                If appo_HW.POWERBUS = 1 Then
                    appo_FRWCore.PowerBus = True
                Else
                    appo_FRWCore.PowerBus = False
                End If
                ' The sorted image goes into the structure. The structure is boxed as the worker
                ' argument.
                appo_FRWCore.StructImageHEX = appo_StructImageHEX

                ' The application version is carried into the worker. A version of 0.0.0 turns off
                ' the EVO 2 and EVO 4 reset step in SendHEX.
                appo_FRWCore.vBuildDevice = appo_VersionDevice(2)
                appo_FRWCore.vMajDevice = appo_VersionDevice(0)
                appo_FRWCore.vMinDevice = appo_VersionDevice(1)

                ' The flag is cleared only here, right before the worker starts, so a StopUpgrade
                ' call during the earlier sleeps has no effect.
                lcAbort = False    'un annullamento precedente non ferma questo upgrade
                ' RunWorkerAsync throws if the worker is still busy with a previous run. That
                ' exception lands in the Catch below as ErrorGeneric.
                lcBackgroundWorker.RunWorkerAsync(appo_FRWCore)
                Return enRunActionResult.Success

            Else
                Return enRunActionResult.ErrorID_FRWNotFound
            End If
        Catch ex As Exception
            Ins2Log(ex.Message)
            Return enRunActionResult.ErrorGeneric
        End Try

    End Function

    ''' <summary>
    ''' This returns True without touching the driver or the worker. The driver is released by the
    ''' worker methods and by the next RunAction call.
    ''' </summary>
    Public Function CleanUp() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This starts a MOT-file upgrade for old devices. The firmware must have exactly one
    ''' bootloader entry, and that entry must have EVO 5. The MOT file must also exist. The
    ''' port-open test, the sleeps and the screensaver handling match the HEX path. The worker
    ''' receives a structFRWCoreOldIME and runs SendMOT, which reopens the port at the baud rates it
    ''' chooses.
    ''' </summary>
    Public Function RunActionOldDeviceIME(ByVal ID_FRW As Integer, ByVal PathMOT As String, ByVal ObjectCode As Integer, ByVal DeviceAddress As Integer, ByVal ForceNoChangeBaud As Boolean) As enRunActionResult
        Try
            Dim appo_Val As Integer
            Dim appo_Msg As String = ""

            glID_HW = ObjectCode.ToString
            Dim appo_HW As cInfo_HW = glXMLConf.Info_HWs(glID_HW)
            If appo_HW IsNot Nothing Then
                Dim appo_IDFirmware As String = ID_FRW.ToString
                Dim appo_FRW As cFirmware = Nothing
                Try
                    appo_FRW = appo_HW.Firmwares.Item(appo_IDFirmware)
                Catch ex As Exception

                End Try
                If IsNothing(appo_FRW) Then
                    appo_Msg = "ID_FRW wrong"
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorID_FRW
                End If

                'per i dispositivi vecchi deve esserci una sola versione
                If Not appo_FRW.FirmwareBootloaderVersions.Count = 1 Then
                    appo_Msg = "Firmware numbers wrong"
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorFirmwaresNumberWrong
                End If

                ' Only EVO 5 firmware may take this path. Other values return
                ' ErrorEVOParameterWrong before the port is touched.
                If appo_FRW.FirmwareBootloaderVersions(0).EVO <> 5 Then
                    appo_Msg = "Evo type wrong"
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorEVOParameterWrong
                End If

                ' The MOT path is checked now so that a missing file fails synchronously. SendMOT
                ' later reads every line of this file.
                If Not IO.File.Exists(PathMOT) Then
                    appo_Msg = "File MOT not found"
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorMotFileNotFound
                End If

                ' The previous driver is released before the next one is built, as in the HEX
                ' path.
                If lcProt IsNot Nothing Then
                    lcProt.CleanUp()
                End If
                lcProt = New ModBusProt
                lcProt.MediaType = CType(glMediaType, ModBusProt.enDriverMediaType)
                lcProt.PathLogging = glPathLogging
                ' Each old-device frame gets a single attempt.
                lcProt.Retry = 1
                lcProt.Logging = glLogging
                lcProt.IpAddress = glIPAddress
                lcProt.StopBit = lcStopBit

                appo_Val = lcProt.InitCOM(glCommPort, CInt(glBaudRate), lcParity, CType(glProtocolMode, cInfo_HW.enCommModality), appo_Msg)
                If appo_Val = False Then
                    Ins2Log(appo_Msg)
                    Return enRunActionResult.ErrorComNotOpen
                End If

                ' As in the HEX path, the port is opened, held for four seconds, released, and
                ' left idle for two seconds before the worker starts.
                Threading.Thread.Sleep(4000)
                lcProt.CleanUp()
                Threading.Thread.Sleep(2000)

                appo_Msg = "Start ActionUpgrade"
                Ins2Log(appo_Msg)

                'gestione Screen saver
                If glScreenSaverState = enScreenSaverState.Undefined Then
                    appo_Msg = "Gestione screensaver"
                    Ins2Log(appo_Msg)

                    Dim appo_stateScreenSaver As Boolean = GetScreenSaverState()
                    If appo_stateScreenSaver Then
                        appo_Msg = "Gestione screensaver attivo"
                        Ins2Log(appo_Msg)

                        glScreenSaverState = enScreenSaverState.Active
                        appo_stateScreenSaver = SetScreenSaverState(False, False)
                        appo_Msg = "Disattivazione screensaver:" & appo_stateScreenSaver
                        Ins2Log(appo_Msg)

                    Else
                        appo_Msg = "Gestione screensaver disattivo"
                        Ins2Log(appo_Msg)

                        glScreenSaverState = enScreenSaverState.Disactive
                    End If
                End If

                ' This structure carries the hardware entry itself. SendMOT reads its OLD_IME_
                ' settings from this entry rather than from a new lookup.
                Dim appo_FRWCoreOldIME As New structFRWCoreOldIME
                appo_FRWCoreOldIME.Info_HW = appo_HW
                appo_FRWCoreOldIME.CodeObject = ObjectCode
                appo_FRWCoreOldIME.ID_FRW = ID_FRW
                appo_FRWCoreOldIME.PathMOT = PathMOT
                appo_FRWCoreOldIME.DeviceAddress = DeviceAddress
                appo_FRWCoreOldIME.ForceNoChangeBaud = ForceNoChangeBaud

                lcAbort = False    'un annullamento precedente non ferma questo upgrade
                ' The worker dispatches on the argument's type, so this structure routes the run
                ' to SendMOT.
                lcBackgroundWorker.RunWorkerAsync(appo_FRWCoreOldIME)
                Return enRunActionResult.Success

            Else
                Return enRunActionResult.ErrorID_FRWNotFound
            End If
        Catch ex As Exception
            Ins2Log(ex.Message)
            Return enRunActionResult.ErrorGeneric
        End Try

    End Function


#Region "EVENTI"

    ''' <summary>
    ''' This event is raised from ProgressChanged. CurrentPack is the packet counter or the MOT line
    ''' number, and TotalPack is the expected total. A pair of 0 and the total is sent when the
    ''' packet phase ends or fails.
    ''' </summary>
    Public Event ProgressPackUpgrade(ByVal CurrentPack As Integer, ByVal TotalPack As Integer)
    ''' <summary>
    ''' This event is raised for each step description during a run, and once more from
    ''' RunWorkerCompleted with the final result.
    ''' </summary>
    Public Event TraceActivity(ByVal Description As String, ByVal Result As enResultAction)

    ''' <summary>
    ''' This runs on the worker thread. The culture is set again because UI culture belongs to each
    ''' thread, and the localized resource texts in the reports depend on it. The argument's type
    ''' decides between SendHEX and SendMOT, and the CReport that is returned becomes e.Result for
    ''' RunWorkerCompleted.
    ''' </summary>
    Private Sub lcBackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles lcBackgroundWorker.DoWork
        Try
            Try
                My.Application.ChangeUICulture(glUICulture)
            Catch ex As Exception
                My.Application.ChangeUICulture("EN")
            End Try

            ' The argument arrives boxed as Object. TypeOf checks which structure it holds, and
            ' passing it to the typed parameter unboxes it.
            If TypeOf e.Argument Is structFRWCore Then
                e.Result = SendHEX(e.Argument)
            ElseIf TypeOf e.Argument Is structFRWCoreOldIME Then
                e.Result = SendMOT(e.Argument)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This sends a sorted HEX image to the device and returns a CReport with success or error. It
    ''' picks a packet size and counts the packets, then opens the port. The device is taken through
    ''' a fixed order: service session, programming session, an optional reset that depends on EVO,
    ''' boot mode, the data packets, closing of boot mode with a sum, and then closing of the
    ''' programming and service sessions. Any raised error goes to the Catch, which releases the
    ''' port and returns an error report.
    ''' </summary>
    Private Function SendHEX(ByVal FRW As structFRWCore) As CReport
        Dim appo_PackFRL As Integer
        Dim appo_lngSumTotal As UInt64
        Dim appo_Esito As Byte
        Dim appo_Command As Byte
        Dim appo_LastPackOK As Integer
        Try

            'Numero di byte da inviare a frame generalmente 32 ma può essere diverso
            Dim appo_NumByteToSend As Integer
            ' This is the default packet size in bytes. IME devices take their size from
            ' IME_NUMBYTE_FRW_SERIAL. Other devices use PROTOCOL_DYNAMIC_NUMBYTE only when dynamic
            ' frames are enabled, and a configured 0 falls back to 32.
            appo_NumByteToSend = 32

            If glXMLConf.Info_HWs(glID_HW).IME_DEVICE = 1 Then
                'a seconda del tipo di prodotto
                appo_NumByteToSend = glXMLConf.Info_HWs(glID_HW).IME_NUMBYTE_FRW_SERIAL
            Else
                'se supporta ENABLEDFRAMEDYNAMIC
                If FRW.ENABLEDFRAMEDYNAMIC = 0 Then
                    appo_NumByteToSend = 32
                Else
                    appo_NumByteToSend = glXMLConf.Info_HWs(glID_HW).PROTOCOL_DYNAMIC_NUMBYTE
                    If appo_NumByteToSend = 0 Then
                        appo_NumByteToSend = 32
                    End If
                End If
            End If


            'qui conto i frame di Pacchetto FRL che sono da inviare
            For j As Integer = FRW.StructImageHEX.GetLowerBound(0) To FRW.StructImageHEX.GetUpperBound(0)
                ' Blocks whose minADD is &HFFFFFFFF are skipped here and again in the send loop,
                ' so they add no packets.
                If FRW.StructImageHEX(j).minADD <> &HFFFFFFFFUL Then
                    ' The packet count is the data length divided by the packet size and rounded
                    ' up. For example, 100 bytes in 32-byte packets gives Fix(3.125), which is 3,
                    ' and the remainder of 4 adds one more, for 4. Packets dropped later by white
                    ' blocks are still included in this total.
                    Dim n As Integer = CInt(Fix(FRW.StructImageHEX(j).bData.Length / appo_NumByteToSend))
                    If FRW.StructImageHEX(j).bData.Length Mod appo_NumByteToSend <> 0 Then
                        n = n + 1
                    End If
                    'l'ultimo inviato senza gli FF non completi
                    appo_PackFRL += n
                End If
            Next

            ' The hardware entry is taken from the shared glID_HW set by
            ' RunActionWithBooloaderVersion. If it is missing, nothing is sent, and the function
            ' ends without assigning a report.
            Dim appo_HW As cInfo_HW = glXMLConf.Info_HWs(glID_HW)
            Dim appo_Msg As String
            If appo_HW IsNot Nothing Then
                Dim appo_MsgOpen As String
                Dim appo_Send As ModBusProt.enSendDataResult
                Dim appo_Open As Integer
                Dim appo_Log As String
                Try
                    appo_MsgOpen = ""

                    'Apertura COMUNICAZIONE
                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.INITHEX})


                    ' The port is opened on the worker thread. It was released after the test open
                    ' in the RunAction method.
                    appo_Open = lcProt.OpenComm(appo_MsgOpen)

#Region "logging"
                    appo_Log = "INVIO FIRMWARE CON NUMBYTE:" & appo_NumByteToSend
                    Ins2Log(appo_Log)
#End Region

                    If appo_Open = False Then
                        Err.Raise(10001, , appo_MsgOpen)
                        Ins2Log(appo_MsgOpen)
                    Else

                        'Apertura SESSIONE SERVIZI
                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_OPENSERVICESESSION})
                        Dim appo_Tmp() As Byte
                        Dim appo_InFrame() As Byte
                        Dim appo_OutFrameLo() As Byte
                        ' With PowerBus, the payload leaves out the leading interface address.
                        ' MakeGatewayFrame builds the full frame from the interface address, the
                        ' device address and the device code. Without PowerBus, the interface
                        ' address becomes the first byte and the frame is sent directly.
                        If FRW.PowerBus Then
                            appo_InFrame = Nothing
                            ReDim appo_OutFrameLo(0)
                            ReDim appo_Tmp(1)
                            appo_Tmp(0) = 100   'pkt count msb
                            appo_Tmp(1) = 0  'pkt count lsb

                            ' MakeGatewayFrame fills appo_OutFrameLo. Its return value is stored
                            ' in appo_Open but is not examined.
                            appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                            appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                        Else
                            appo_InFrame = Nothing
                            ReDim appo_Tmp(2)
                            appo_Tmp(0) = appo_HW.AddressAction   'Func
                            appo_Tmp(1) = 100   'pkt count msb
                            appo_Tmp(2) = 0  'pkt count lsb
                            ' This is the frame sent right after the report that the service
                            ' session is opening. Its answer decides whether the programming
                            ' session is attempted.
                            appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                        End If

                        ' Without an ACK here, the code jumps to the final Else, which sends the
                        ' service-session close frame and raises the error text.
                        If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                            'Apertura SESSIONE PROGRAMMAZIONE
                            lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_OPENPROGRAMMINGSESSION})

                            ' This opens the programming session after the matching report. It
                            ' uses the same two framing variants as the service session.
                            If FRW.PowerBus Then
                                appo_InFrame = Nothing
                                ReDim appo_OutFrameLo(0)
                                ReDim appo_Tmp(1)
                                appo_Tmp(0) = 101   'pkt count msb
                                appo_Tmp(1) = 0  'pkt count lsb

                                appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                            Else
                                ReDim appo_Tmp(2)
                                appo_InFrame = Nothing
                                appo_Tmp(0) = appo_HW.AddressAction  'Func
                                appo_Tmp(1) = 101   'pkt count msb
                                appo_Tmp(2) = 0  'pkt count lsb
                                appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                            End If

                            ' A failed programming session leads to the Else that closes the
                            ' service session and raises the error.
                            If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                'Comando '6|5' Questo comando invierà il reset device se riconosciuto
                                'Non appare in comunicazione se è =0  (non visualizzabile)
                                If (FRW.vMajDevice = 0) And (FRW.vMinDevice = 0) And (FRW.vBuildDevice = 0) Then
                                    ' A device reporting version 0.0.0 skips the EVO 2 and EVO 4
                                    ' reset step by having EVO set to 0. The original code
                                    ' comments say such a device does not show the reset command.
                                    If FRW.EVO = 2 Or FRW.EVO = 4 Then
                                        FRW.EVO = 0
                                    End If
                                End If
                                ' EVO 2 resets the device and then expects the serial port to
                                ' vanish and come back, in the manner of unplugging and
                                ' replugging, before the session goes on. The last byte of the
                                ' frame is the firmware ID, and CByte throws for values above 255.
                                If FRW.EVO = 2 Then
                                    appo_InFrame = Nothing
                                    ReDim appo_Tmp(3)
                                    appo_Tmp(0) = appo_HW.AddressAction  'Func
                                    appo_Tmp(1) = 101
                                    appo_Tmp(2) = 5
                                    appo_Tmp(3) = CByte(FRW.ID_FRW)    'In base al firmware caricato

                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.RESET_DEVICE})
                                    ' The reset frame uses the interframe timeout here, while the
                                    ' EVO 4 variant uses Timeout_ProgrammingCode.
                                    appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                    ' If the reset is refused, the error text is kept first. The
                                    ' service session is then closed so the device is not left in
                                    ' it, and the saved text is raised.
                                    If appo_Send <> ModBusProt.enSendDataResult.enReturnACK Then
                                        appo_Msg = GetERRFromenSendDataResult(appo_Send, appo_InFrame)
                                        appo_InFrame = Nothing
                                        ReDim appo_Tmp(2)
                                        appo_Tmp(0) = appo_HW.AddressAction  'Func
                                        appo_Tmp(1) = 100
                                        appo_Tmp(2) = 1

                                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSESERVICESESSION})

                                        appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                        Err.Raise(10001, , appo_Msg)
                                    Else

                                        ' The port is released before polling for its removal. An
                                        ' open handle could keep the port present.
                                        lcProt.CleanUp()
                                        'dovrei aspettare una pausa utile ad aprire e chiudere come se fosse un inserimento HD
                                        Dim appo_TimeWaiting As Double = 0
                                        Dim appo_TimeOut As Integer

                                        Dim appo_flgRilascio As Boolean = False

                                        appo_Log = "Start attesa rilascio seriale"
                                        Ins2Log(appo_Log)
                                        ' This timeout is in seconds, because it is compared with
                                        ' Timer, which counts seconds since midnight. The loop
                                        ' exits early once PortComIsPresent returns 0 for
                                        ' glCommPort. If the timeout runs out first, the code
                                        ' moves on to the next wait anyway.
                                        appo_TimeOut = appo_HW.Timeout_ProgrammingCode
                                        appo_TimeWaiting = Timer
                                        ' Each pass sleeps 10 ms and calls DoEvents. DoEvents
                                        ' pumps any Windows Forms messages waiting for this worker
                                        ' thread.
                                        Do While Timer < appo_TimeWaiting + appo_TimeOut
                                            ' Timer restarts at 0 after midnight. Subtracting
                                            ' 86400 keeps the start on the same scale. For
                                            ' example, a start at 86390 becomes -10, so a
                                            ' 30-second wait still ends at 20 on the new day.
                                            If Timer < appo_TimeWaiting Then appo_TimeWaiting = appo_TimeWaiting - 86400    'mezzanotte: Timer riparte da 0
                                            Threading.Thread.Sleep(10)
                                            System.Windows.Forms.Application.DoEvents()
                                            'verifica se la seriale è presente
                                            appo_Open = PortComIsPresent(glCommPort)
                                            'aspetto il rilascio
                                            If appo_Open = 0 Then
                                                Debug.Print(Now & " detach")
                                                appo_flgRilascio = True
                                                Exit Do
                                            End If
                                        Loop
                                        appo_Log = "Stop attesa rilascio seriale"
                                        Ins2Log(appo_Log)


                                        appo_Log = "Start attesa inserimento seriale"
                                        Ins2Log(appo_Log)
                                        appo_flgRilascio = False
                                        ' The second wait lasts up to Timeout_COM seconds for
                                        ' PortComIsPresent to return -1. Only that result sets the
                                        ' flag that lets the upgrade continue.
                                        appo_TimeOut = appo_HW.Timeout_COM
                                        appo_TimeWaiting = Timer
                                        Do While Timer < appo_TimeWaiting + appo_TimeOut
                                            If Timer < appo_TimeWaiting Then appo_TimeWaiting = appo_TimeWaiting - 86400    'mezzanotte: Timer riparte da 0
                                            Threading.Thread.Sleep(10)
                                            System.Windows.Forms.Application.DoEvents()
                                            'verifica se la seriale è presente
                                            appo_Open = PortComIsPresent(glCommPort)
                                            appo_Log = "La Porta è " & PortComIsPresent(glCommPort)
                                            Ins2Log(appo_Log)
                                            'aspetto l'inserimento
                                            If appo_Open = -1 Then
                                                appo_Log = "Seriale trovata su COM:" & glCommPort
                                                Ins2Log(appo_Log)
                                                appo_flgRilascio = True
                                                Exit Do
                                            End If
                                        Loop
                                        appo_Log = "Stop attesa inserimento seriale"
                                        Ins2Log(appo_Log)

                                        ' If the port never reappears, the run stops with the
                                        ' localized not-found message.
                                        If appo_flgRilascio = False Then
                                            appo_Msg = My.Resources.Resources.INSERTIONNOTFOUND
                                            Err.Raise(10001, , appo_Msg)
                                        End If

                                        appo_Log = "Start attesa seriale operativa"
                                        Ins2Log(appo_Log)
                                        ' The code waits 4 more seconds before it resets and
                                        ' reopens the driver, which gives the reappeared port time
                                        ' to become usable.
                                        WaitFor(4)
                                        lcProt.CleanUp()

                                        appo_Log = "Open Com Port"
                                        Ins2Log(appo_Log)

                                        ' The driver is reopened on the same port number, and the
                                        ' upgrade continues with boot mode.
                                        appo_Open = lcProt.OpenComm(appo_MsgOpen)
                                        If appo_Open = False Then
                                            appo_Msg = appo_MsgOpen
                                            Err.Raise(10001, , appo_Msg)
                                        End If
                                        appo_Log = "Com Port opened"
                                        Ins2Log(appo_Log)

                                    End If
                                ElseIf FRW.EVO = 4 Then
                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.RESET_DEVICE})
                                    'è ECHOMULTIFRAME allora metto il timer ProgrammingCode
                                    If FRW.PowerBus Then
                                        ' EVO 4 sends a reset within the current connection and
                                        ' uses Timeout_ProgrammingCode as the answer timeout,
                                        ' because the device must answer this frame after the
                                        ' reset. The gateway payload again leaves out the
                                        ' interface address.
                                        appo_InFrame = Nothing
                                        ReDim appo_OutFrameLo(0)
                                        ReDim appo_Tmp(2)
                                        appo_Tmp(0) = 101
                                        appo_Tmp(1) = 5
                                        appo_Tmp(2) = CByte(FRW.ID_FRW)    'In base al firmware caricato

                                        appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                        appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_ProgrammingCode)
                                    Else
                                        appo_InFrame = Nothing
                                        ReDim appo_Tmp(3)
                                        appo_Tmp(0) = appo_HW.AddressAction  'Func
                                        appo_Tmp(1) = 101
                                        appo_Tmp(2) = 5
                                        appo_Tmp(3) = CByte(FRW.ID_FRW)    'In base al firmware caricato
                                        appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_ProgrammingCode)
                                    End If
                                    ' A refused EVO 4 reset closes the service session in the
                                    ' matching framing and raises the saved error text.
                                    If appo_Send <> ModBusProt.enSendDataResult.enReturnACK Then
                                        appo_Msg = GetERRFromenSendDataResult(appo_Send, appo_InFrame)

                                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSESERVICESESSION})

                                        If FRW.PowerBus Then
                                            appo_InFrame = Nothing
                                            ReDim appo_OutFrameLo(0)
                                            ReDim appo_Tmp(1)
                                            appo_Tmp(0) = 100   'pkt count msb
                                            appo_Tmp(1) = 1  'pkt count lsb

                                            appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                            appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                        Else
                                            appo_InFrame = Nothing
                                            ReDim appo_Tmp(2)
                                            appo_Tmp(0) = appo_HW.AddressAction   'Func
                                            appo_Tmp(1) = 100   'pkt count msb
                                            appo_Tmp(2) = 1  'pkt count lsb
                                            appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                        End If
                                        Err.Raise(10001, , appo_Msg)
                                    Else

                                        ' After an accepted EVO 4 reset, PowerBus or IME devices
                                        ' get a fixed pause before boot mode. Other devices go
                                        ' straight on.
                                        If FRW.PowerBus Or glXMLConf.Info_HWs(FRW.ID_HW).IME_DEVICE = 1 Then

                                            'dovrei aspettare una pausa utile ad aprire e chiudere come se fosse un inserimento HD
                                            Dim appo_TimeWaiting As Double = 0
                                            Dim appo_TimeOut As Integer
                                            Dim appo_flgRilascio As Boolean = False

                                            appo_Log = "Start attesa reset device"
                                            Ins2Log(appo_Log)

                                            ' The pause is a fixed 5 seconds, measured with Timer
                                            ' and with the same midnight wrap correction.
                                            appo_TimeOut = 5
                                            appo_TimeWaiting = Timer
                                            Do While Timer < appo_TimeWaiting + appo_TimeOut
                                                If Timer < appo_TimeWaiting Then appo_TimeWaiting = appo_TimeWaiting - 86400    'mezzanotte: Timer riparte da 0
                                                Threading.Thread.Sleep(10)
                                                System.Windows.Forms.Application.DoEvents()
                                            Loop

                                            appo_Log = "Stop attesa reset device"
                                            Ins2Log(appo_Log)

                                        End If

                                    End If
                                End If


                                'Apertura modo BOOT
                                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_OPENBOOTMODE})

                                ' The boot-mode frame announces the total packet count, the object
                                ' code and the firmware ID, followed by three zero bytes. The
                                ' serial variant has one more byte at the front for the interface
                                ' address. The time allowed for the answer is
                                ' Timeout_Boot_mode_Session.
                                If FRW.PowerBus Then
                                    appo_InFrame = Nothing
                                    ReDim appo_OutFrameLo(0)
                                    ReDim appo_Tmp(9)
                                    appo_Tmp(0) = 101   'pkt count msb
                                    appo_Tmp(1) = 2
                                    ' This is a big-endian split. For example, 300 packets gives
                                    ' 300 \ 256 = 1 and 300 And 255 = 44. CByte throws an overflow
                                    ' for counts above 65535, and so does the object code split
                                    ' two lines below, and the run then fails through the Catch.
                                    appo_Tmp(2) = CByte(appo_PackFRL \ 256)
                                    appo_Tmp(3) = CByte(appo_PackFRL And 255)

                                    appo_Tmp(4) = CByte(FRW.CodeObject \ 256)
                                    appo_Tmp(5) = CByte(FRW.CodeObject And 255)     'stringa PASSWORD di programmazione dell'ARTICOLO COMM_OVER_GSM_CODEOBJ

                                    appo_Tmp(6) = CByte(FRW.ID_FRW)
                                    appo_Tmp(7) = 0
                                    appo_Tmp(8) = 0
                                    appo_Tmp(9) = 0

                                    appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                    appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_Boot_mode_Session)
                                Else
                                    ' The serial frame has 11 bytes: the interface address, the
                                    ' two command bytes, the packet count (2 bytes), the object
                                    ' code (2 bytes), the firmware ID and three zeros.
                                    ReDim appo_Tmp(10)
                                    appo_InFrame = Nothing
                                    appo_Tmp(0) = appo_HW.AddressAction
                                    appo_Tmp(1) = 101   'pkt count msb
                                    appo_Tmp(2) = 2
                                    appo_Tmp(3) = CByte(appo_PackFRL \ 256)
                                    appo_Tmp(4) = CByte(appo_PackFRL And 255)

                                    appo_Tmp(5) = CByte(FRW.CodeObject \ 256)
                                    appo_Tmp(6) = CByte(FRW.CodeObject And 255) 'stringa PASSWORD di programmazione dell'ARTICOLO COMM_OVER_GSM_CODEOBJ
                                    appo_Tmp(7) = CByte(FRW.ID_FRW)
                                    appo_Tmp(8) = 0
                                    appo_Tmp(9) = 0
                                    appo_Tmp(10) = 0

                                    appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_Boot_mode_Session)
                                End If

                                'Aggiunta su seriale non si vede ACK. cotrollo
                                If appo_Send <> ModBusProt.enSendDataResult.enReturnACK Then
                                    ' According to the existing comment, the ACK for boot mode is
                                    ' not seen on serial links. For serial media, the code instead
                                    ' waits the whole boot-session timeout in seconds and then
                                    ' carries on as though the ACK had arrived. LAN media with no
                                    ' ACK goes to the closing branch.
                                    If glMediaType = ModGen.enMediaType.MediaCOM Then
                                        Dim appo_TimeWaiting As Double = 0
                                        appo_Log = String.Format("Wait for:{0} second for Open boot session", appo_HW.Timeout_Boot_mode_Session)
                                        Ins2Log(appo_Log)
                                        appo_TimeWaiting = Timer
                                        Do While Timer < appo_TimeWaiting + appo_HW.Timeout_Boot_mode_Session
                                            If Timer < appo_TimeWaiting Then appo_TimeWaiting = appo_TimeWaiting - 86400    'mezzanotte: Timer riparte da 0
                                            System.Windows.Forms.Application.DoEvents()
                                        Loop


                                        appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                    End If
                                End If


                                ' This is the data phase. Every non-empty block is cut into
                                ' packets of appo_NumByteToSend bytes. Each packet gets a running
                                ' counter starting at 1, the start address, the data and a 16-bit
                                ' checksum, and is sent one at a time. The data-byte sums of
                                ' accepted packets are added together for the boot-mode close
                                ' frame.
                                If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                    Dim appo_AddressPacket As UInt32
                                    Dim appo_j As Integer
                                    Dim appo_ContRow As Integer = 1    'counter fw
                                    Dim appo_CHK As Integer
                                    Dim appo_Chk_sum As UInt64
                                    ' The template is 12 + N bytes, with indexes 0 to 11 + N: ten
                                    ' header bytes, N data bytes at indexes 10 to 9 + N, and two
                                    ' checksum bytes at the end. For N = 32 it holds 44 bytes, and
                                    ' the checksum sits at indexes 42 and 43.
                                    Dim appo_FrameToSend(11 + appo_NumByteToSend) As Byte

                                    ' The template is pre-filled with the firmware's Filler byte.
                                    ' A short last packet in fixed-size mode therefore has its
                                    ' unused data bytes padded with Filler, and those bytes count
                                    ' toward both sums.
                                    For j As Integer = appo_FrameToSend.GetLowerBound(0) To appo_FrameToSend.GetUpperBound(0)
                                        appo_FrameToSend(j) = FRW.Filler
                                    Next


                                    ' White blocks are address ranges taken from the firmware
                                    ' entry. Any packet that overlaps one of them is skipped.
                                    Dim MyFirmware As cFirmware = FRW.Firmware
                                    Dim arrWhiteBlocks As ArrayList = Nothing
                                    If MyFirmware.WhiteBlocks IsNot Nothing Then
                                        arrWhiteBlocks = MyFirmware.WhiteBlocks
                                    End If

                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_DWN_PACKET})

                                    ' Blocks are walked in their sorted order. The abort flag is
                                    ' tested before each block and before each packet. After an
                                    ' abort, the loops end and the normal closing frames are still
                                    ' sent.
                                    For j As Integer = FRW.StructImageHEX.GetLowerBound(0) To FRW.StructImageHEX.GetUpperBound(0)
                                        If lcAbort Then Exit For
                                        ' These are the same empty-block markers that the packet
                                        ' count skipped.
                                        If FRW.StructImageHEX(j).minADD <> &HFFFFFFFFUL Then
                                            'per ogni struttura inizio l'invio
                                            Dim appo_LB As Integer = LBound(FRW.StructImageHEX(j).bData)
                                            ' The step through the block equals the packet size,
                                            ' so appo_i is the byte offset of each packet within
                                            ' the block.
                                            Dim appo_UB As Integer = UBound(FRW.StructImageHEX(j).bData)
                                            Dim appo_Step As Integer = appo_NumByteToSend
                                            ' This remembers the counter of the block's first
                                            ' packet. The NACK recovery below uses it to map a
                                            ' counter back to a byte offset inside this block.
                                            Dim appo_ContRowBlock As Integer = appo_ContRow    'counter del primo pacchetto del blocco
                                            For appo_i As Integer = appo_LB To appo_UB Step appo_Step
                                                'qui lavoro un pacchetto
                                                If lcAbort Then Exit For

                                                ' The packet address is the block's base address
                                                ' plus the offset. For example, base &H00012300 plus
                                                ' offset &H40 gives &H00012340.
                                                appo_AddressPacket = appo_i + FRW.StructImageHEX(j).minADD

                                                Dim AddToSend As Boolean = True

                                                ' This is an overlap test between two inclusive
                                                ' ranges: the packet range [address, address + N -
                                                ' 1] and each white block's [Startblk, Endblk]. For
                                                ' example, a 32-byte packet at 1000 covers up to
                                                ' 1031, so it overlaps a block that starts at 1020.
                                                ' A skipped packet is only logged. It does not move
                                                ' the counter forward and it is not reported as
                                                ' progress.
                                                If arrWhiteBlocks IsNot Nothing AndAlso arrWhiteBlocks.Count > 0 Then
                                                    Dim WhiteBF As IEnumerable(Of cWhiteBlocks) = From myWhiteB As cWhiteBlocks In arrWhiteBlocks
                                                                                                  Where (appo_AddressPacket <= myWhiteB.Endblk And appo_AddressPacket + appo_NumByteToSend - 1 >= myWhiteB.Startblk)
                                                                                                  Select myWhiteB
                                                    If WhiteBF.Count > 0 Then
                                                        'questo pacchetto viene saltato
                                                        'questo vuoto è segnalato nel log
                                                        appo_Log = String.Format("WHITE BLOCK found for packet: start:{0} end:{1}", appo_AddressPacket, appo_AddressPacket + appo_NumByteToSend - 1)
                                                        Ins2Log(appo_Log)
                                                        AddToSend = False
                                                    End If
                                                End If

                                                ' This section builds the packet, sends it and, on a
                                                ' NACK, may move the send position back to the
                                                ' device's last accepted counter.
                                                If AddToSend Then

#Region "RESEND PACKET"

                                                    Dim appo_lngSumPacket As UInt64 = 0

                                                    ' Each packet starts from a copy of the
                                                    ' Filler-filled template, so bytes from a previous
                                                    ' packet never leak into this one.
                                                    Dim appo_OutFrame() As Byte = appo_FrameToSend.Clone()
                                                    appo_InFrame = Nothing
                                                    ' The header bytes are: interface address, the two
                                                    ' command bytes for a data packet, the 16-bit
                                                    ' counter, the data length, and the 32-bit address
                                                    ' in big-endian order.
                                                    appo_OutFrame(0) = appo_HW.AddressAction 'Func
                                                    appo_OutFrame(1) = 101      'pkt count msb
                                                    appo_OutFrame(2) = 3

                                                    ' The counter goes out high byte first. For example,
                                                    ' counter 300 is sent as 1 and 44. CByte throws once
                                                    ' the counter passes 65535.
                                                    appo_OutFrame(3) = CByte(appo_ContRow \ 256)        'Countermsb  255 é un valore che può dare problemi perchè il 255 serve per gestire dynamic
                                                    appo_OutFrame(4) = CByte(appo_ContRow And 255)      'Counterlsb

                                                    ' The length byte holds the fixed packet size.
                                                    ' Dynamic mode overwrites it below for a short last
                                                    ' packet.
                                                    appo_OutFrame(5) = appo_NumByteToSend
                                                    ' The address is split big-endian by masking and
                                                    ' integer division. For example, &H00012340 gives
                                                    ' the bytes &H00, &H01, &H23 and &H40.
                                                    appo_OutFrame(6) = (appo_AddressPacket And &HFF000000UL) \ 16777216
                                                    appo_OutFrame(7) = (appo_AddressPacket And &HFF0000UL) \ 65536
                                                    appo_OutFrame(8) = (appo_AddressPacket And &HFF00UL) \ 256
                                                    appo_OutFrame(9) = (appo_AddressPacket And &HFFUL)

                                                    Dim appo_Num_Byte_Dati As Integer

                                                    ' This is the last packet of a block, where fewer
                                                    ' than N bytes remain. Only the remaining bytes are
                                                    ' copied over the Filler bytes of the template.
                                                    If appo_i + appo_NumByteToSend > FRW.StructImageHEX(j).bData.Length Then
                                                        'sto copiando dalla lunghezza del file in poi no ricopio
                                                        Buffer.BlockCopy(FRW.StructImageHEX(j).bData, appo_i, appo_OutFrame, 10, FRW.StructImageHEX(j).bData.Length - appo_i)


                                                        'Qui utilizzo il protocollo dinamico (ammettendo che anche bootloader lo supportino.
                                                        'Pertanto per ora non distinguo più fra OLD e NEW )
                                                        'Lo faccio solo se lo supporta.
                                                        If FRW.ENABLEDFRAMEDYNAMIC <> 0 Then
                                                            ' When dynamic frames are enabled, the short packet
                                                            ' is sent at its real length instead of being
                                                            ' padded.
                                                            Dim appo_ProtDinamico() As Byte = appo_OutFrame.Clone()

                                                            ' The length byte becomes the number of bytes left.
                                                            ' For example, with a 100-byte block and 32-byte
                                                            ' packets, the packet at offset 96 carries 4 bytes.
                                                            appo_ProtDinamico(5) = FRW.StructImageHEX(j).bData.Length - appo_i

                                                            ' The frame is resized to 12 plus the remaining
                                                            ' bytes: ten header bytes, the data, and two
                                                            ' checksum bytes. With 4 remaining bytes the frame
                                                            ' holds 16 bytes, and the checksum sits at indexes
                                                            ' 14 and 15. ReDim Preserve keeps the header and
                                                            ' data already copied in.
                                                            ReDim Preserve appo_ProtDinamico(9 + appo_ProtDinamico(5) + 1 + 1)  '+2 (CRC + stop)

                                                            appo_OutFrame = appo_ProtDinamico.Clone
                                                        End If

                                                    Else
                                                        ' A full packet copies exactly N bytes from the
                                                        ' block at the current offset.
                                                        Buffer.BlockCopy(FRW.StructImageHEX(j).bData, appo_i, appo_OutFrame, 10, appo_NumByteToSend)
                                                    End If


                                                    ' The checksum is the length byte, plus the low and
                                                    ' high 16-bit halves of the address, plus every data
                                                    ' byte, kept to 16 bits. For example, length 32,
                                                    ' address &H00012340 (so &H2340 = 9024 and &H0001 =
                                                    ' 1) and 32 bytes of &HFF (8160) give 17217, which
                                                    ' is &H4341.
                                                    appo_CHK = 0
                                                    appo_CHK = appo_OutFrame(5)

                                                    ' Bytes 8 and 9 make the low 16 bits of the address.
                                                    appo_Num_Byte_Dati = appo_OutFrame(8) * 256          'Pid Calc
                                                    appo_Num_Byte_Dati = appo_Num_Byte_Dati + appo_OutFrame(9)

                                                    appo_CHK = appo_CHK + appo_Num_Byte_Dati

                                                    appo_Num_Byte_Dati = 0
                                                    ' Bytes 6 and 7 make the high 16 bits of the
                                                    ' address.
                                                    appo_Num_Byte_Dati = appo_OutFrame(6) * 256             'Length Calc.
                                                    appo_Num_Byte_Dati = appo_Num_Byte_Dati + appo_OutFrame(7)

                                                    appo_CHK = appo_CHK + appo_Num_Byte_Dati


                                                    appo_Num_Byte_Dati = 0

                                                    ' The data sum covers only the bytes named by the
                                                    ' length byte in dynamic mode. In fixed mode it
                                                    ' covers the whole N-byte area, Filler padding
                                                    ' included. appo_lngSumPacket collects the same
                                                    ' bytes for the close-session sum.
                                                    If FRW.ENABLEDFRAMEDYNAMIC <> 0 Then
                                                        'calcolo in casi di framedynamic
                                                        For appo_j = 10 To 9 + appo_OutFrame(5)
                                                            appo_Num_Byte_Dati = appo_Num_Byte_Dati + appo_OutFrame(appo_j)         'Dati Calc.
                                                            appo_lngSumPacket = appo_lngSumPacket + appo_OutFrame(appo_j)
                                                        Next
                                                    Else
                                                        'for calcd chk
                                                        For appo_j = 10 To 9 + appo_NumByteToSend
                                                            appo_Num_Byte_Dati = appo_Num_Byte_Dati + appo_OutFrame(appo_j)         'Dati Calc.
                                                            appo_lngSumPacket = appo_lngSumPacket + appo_OutFrame(appo_j)
                                                        Next
                                                    End If
                                                    ' No overflow check is needed before the mask, since
                                                    ' even 255 data bytes of value 255 plus the header
                                                    ' terms stay far below the Integer limit.
                                                    appo_CHK = appo_CHK + appo_Num_Byte_Dati

                                                    ' Only the low 16 bits are kept. For example, 70000
                                                    ' becomes 4464.
                                                    appo_CHK = appo_CHK And 65535


                                                    ' The checksum is written high byte first into the
                                                    ' last two positions, which in both the fixed and
                                                    ' the dynamic frame follow the data directly.
                                                    appo_OutFrame(appo_OutFrame.Length - 2) = appo_CHK \ 256      'Aggiungo il CHK
                                                    appo_OutFrame(appo_OutFrame.Length - 1) = appo_CHK And 255

                                                    ' For PowerBus, the first byte (the interface
                                                    ' address) is removed, and the rest is wrapped
                                                    ' through MakeGatewayFrame.
                                                    If FRW.PowerBus Then
                                                        ' This buffer has Length - 1 bytes, one fewer than
                                                        ' the packet, to hold everything after byte 0.
                                                        Dim appo_TmpOutFrame(appo_OutFrame.Length - 2) As Byte
                                                        ' Copying starts at index 1, so the two command
                                                        ' bytes, the header, the data and the checksum are
                                                        ' moved over in order.
                                                        Buffer.BlockCopy(appo_OutFrame, 1, appo_TmpOutFrame, 0, appo_OutFrame.Length - 1)
                                                        ReDim appo_OutFrameLo(0)
                                                        appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_TmpOutFrame, appo_OutFrameLo)

                                                        'This frame required answer...this frame is necessary in order to complete the packet programming
                                                        appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                                    Else
                                                        appo_Send = lcProt.SendFrame(appo_OutFrame, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                                    End If


                                                    ' A NACK may carry the device's last accepted packet
                                                    ' counter. If it does, the code either treats the
                                                    ' packet as done or resumes just after that counter,
                                                    ' instead of failing straight away.
                                                    If appo_Send = ModBusProt.enSendDataResult.enReturnNACK Then

                                                        '-gestita ripetizione....
                                                        ' Nella risposta di ciascun Pacchetto il bootloader rinvierà in [0] 229 e [1] ERR e [2,3] l'ultimo counter OK.
                                                        ' ERR 19 innesca il riposizionamento del master in fase di upgrade sul counter OK + 1  mandando di fatto il pacchetto dopo l'ultimo OK.
                                                        ' Se ci fossero degli errori superiori al pacchetto successivo all'ultimo OK calibra il puntatore di caricamento e riprende.
                                                        If FRW.PowerBus Then
                                                            ' The gateway answer carries the result, the command
                                                            ' and the counter at indexes 9 to 12, while a direct
                                                            ' answer has them at indexes 1 to 4. A shorter
                                                            ' answer leaves the three values as an earlier NACK
                                                            ' in this call set them, starting from zero.
                                                            If appo_InFrame.Length >= 13 Then
                                                                appo_Esito = appo_InFrame(9)
                                                                appo_Command = appo_InFrame(10)
                                                                appo_LastPackOK = appo_InFrame(11) * 256 + appo_InFrame(12)
                                                            End If
                                                        Else
                                                            If appo_InFrame.Length >= 5 Then
                                                                appo_Esito = appo_InFrame(1)
                                                                appo_Command = appo_InFrame(2)
                                                                appo_LastPackOK = appo_InFrame(3) * 256 + appo_InFrame(4)
                                                            End If
                                                        End If

                                                        ' Only the result 229 together with the command 19,
                                                        ' as named in the comment above, starts the
                                                        ' recovery. Any other NACK keeps appo_Send as NACK
                                                        ' and goes to the closing branch.
                                                        If appo_Esito = 229 Then
                                                            If appo_Command = 19 Then
                                                                ' A last accepted counter beyond the current one
                                                                ' cannot be matched to a send position, so the NACK
                                                                ' stands and the upgrade closes with an error.
                                                                If appo_LastPackOK > appo_ContRow Then
                                                                    'Repack - Sono peggio di dove sono quindi ci sono dei pacchetti saltati?
                                                                    appo_Log = "**** ERROR **** LAST OK AFTER CURRENT POSITION IMPOSSIBLE TO RETRY"
                                                                    Ins2Log(appo_Log)
                                                                    appo_Send = ModBusProt.enSendDataResult.enReturnNACK
                                                                Else
                                                                    ' If the device has already accepted this counter,
                                                                    ' the packet is counted as sent and the loop moves
                                                                    ' on.
                                                                    If appo_ContRow = appo_LastPackOK Then
                                                                        'Repack - è Retry
                                                                        appo_Log = "**** ERROR **** LAST OK IS CURRENT FRAME"
                                                                        Ins2Log(appo_Log)
                                                                        appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                                                    Else
                                                                        appo_Log = "**** ERROR **** LAST OK IS PREVIOUS FRAME FIND IT"
                                                                        Ins2Log(appo_Log)
                                                                        ' The counter is rebuilt from the block's first
                                                                        ' counter minus one, so stepping through the block's
                                                                        ' offsets pairs each offset with the counter of the
                                                                        ' packet before it. For example, a block starting at
                                                                        ' counter 10 pairs offset 0 with 9, offset 32 with
                                                                        ' 10 and offset 64 with 11.
                                                                        Dim appo_ActualPackFRL As Integer = appo_ContRowBlock - 1    'i counter proseguono da un blocco all'altro
                                                                        Dim appo_ActualCont As Integer
                                                                        ' If the last accepted counter falls outside this
                                                                        ' block, no match is found. appo_Send then stays
                                                                        ' NACK and the upgrade closes with an error.
                                                                        For appo_ActualCont = LBound(FRW.StructImageHEX(j).bData) To UBound(FRW.StructImageHEX(j).bData) Step appo_NumByteToSend
                                                                            If appo_ActualPackFRL = appo_LastPackOK Then
                                                                                'riprendo dal pacchetto dopo l'ultimo OK: il passo del ciclo porta avanti appo_i e appo_ContRow
                                                                                appo_Log = "**** ERROR **** NEW POINT FRAME FOUND RETRY FROM THIS POINT"
                                                                                Ins2Log(appo_Log)
                                                                                ' With a match, the counter is set to the last
                                                                                ' accepted one. The normal increment after the ACK
                                                                                ' branch then moves it to the next packet.
                                                                                appo_ContRow = appo_ActualPackFRL
                                                                                ' The offset is set one step back so that the For
                                                                                ' loop's own step lands on the resend position. In
                                                                                ' the example above, a last accepted counter of 11
                                                                                ' matches at offset 64, appo_i becomes 32, the loop
                                                                                ' steps to 64, and the counter becomes 12, which
                                                                                ' pairs with offset 64.
                                                                                appo_i = appo_ActualCont - appo_Step
                                                                                ' The refused packet's data is left out of the total
                                                                                ' because it will be sent again.
                                                                                appo_lngSumPacket = 0    'il pacchetto rifiutato non entra nella somma dei dati: lo si rimanda
                                                                                appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                                                                Exit For
                                                                            End If
                                                                            appo_ActualPackFRL = appo_ActualPackFRL + 1
                                                                        Next
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If


                                                    ' Only accepted packets add to the running data sum
                                                    ' that goes out with the boot-mode close frame.
                                                    If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                                        appo_lngSumTotal = appo_lngSumTotal + appo_lngSumPacket
                                                    Else
                                                        ' A failed packet resets the progress display to
                                                        ' zero before the closing sequence.
                                                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.ProgressPackUpgrade, .CurrentPack = 0, .TotalPack = appo_PackFRL})

                                                        ' The error text is taken before the closing frames
                                                        ' are sent, because those frames reuse appo_Send and
                                                        ' appo_InFrame.
                                                        appo_Msg = GetERRFromenSendDataResult(appo_Send, appo_InFrame)
                                                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSEBOOTMODE})

                                                        If FRW.PowerBus Then
                                                            appo_InFrame = Nothing
                                                            ReDim appo_OutFrameLo(0)
                                                            ReDim appo_Tmp(3)
                                                            ' The close frame carries the low 16 bits of the sum
                                                            ' of accepted data bytes. For example, a total of
                                                            ' &H1ABCD is sent as &HAB and &HCD.
                                                            appo_Chk_sum = appo_lngSumTotal And 65535
                                                            appo_Tmp(0) = 101   'pkt count msb
                                                            appo_Tmp(1) = 4  'pkt count lsb
                                                            appo_Tmp(2) = appo_Chk_sum \ 256
                                                            appo_Tmp(3) = appo_Chk_sum And 255

                                                            appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                                            appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                                        Else
                                                            appo_InFrame = Nothing
                                                            ReDim appo_Tmp(4)
                                                            appo_Chk_sum = appo_lngSumTotal And 65535

                                                            appo_Tmp(0) = appo_HW.AddressAction   'Func
                                                            appo_Tmp(1) = 101   'pkt count msb
                                                            appo_Tmp(2) = 4  'pkt count lsb
                                                            appo_Tmp(3) = appo_Chk_sum \ 256
                                                            appo_Tmp(4) = appo_Chk_sum And 255

                                                            appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                                        End If

                                                        appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                                        If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                                            lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSEPROGRAMMINGSESSION})

                                                            If FRW.PowerBus Then
                                                                appo_InFrame = Nothing
                                                                ReDim appo_OutFrameLo(0)
                                                                ReDim appo_Tmp(1)
                                                                appo_Tmp(0) = 101   'pkt count msb
                                                                appo_Tmp(1) = 1  'pkt count lsb

                                                                appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                                                appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                                            Else
                                                                appo_InFrame = Nothing
                                                                ReDim appo_Tmp(2)
                                                                appo_Tmp(0) = appo_HW.AddressAction   'Func
                                                                appo_Tmp(1) = 101   'pkt count msb
                                                                appo_Tmp(2) = 1  'pkt count lsb
                                                                appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                                            End If

                                                            appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                                            If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                                                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSESERVICESESSION})

                                                                If FRW.PowerBus Then
                                                                    appo_InFrame = Nothing
                                                                    ReDim appo_OutFrameLo(0)
                                                                    ReDim appo_Tmp(1)
                                                                    appo_Tmp(0) = 100   'pkt count msb
                                                                    appo_Tmp(1) = 1  'pkt count lsb

                                                                    appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                                                    appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                                                Else
                                                                    appo_InFrame = Nothing
                                                                    ReDim appo_Tmp(2)
                                                                    appo_Tmp(0) = appo_HW.AddressAction   'Func
                                                                    appo_Tmp(1) = 100   'pkt count msb
                                                                    appo_Tmp(2) = 1  'pkt count lsb
                                                                    appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                                                End If
                                                            End If
                                                        End If

                                                        Err.Raise(10001, , appo_Msg)
                                                    End If

                                                    ' Progress is reported after each accepted packet,
                                                    ' using the counter as the current position and the
                                                    ' precomputed count as the total.
                                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.ProgressPackUpgrade, .CurrentPack = appo_ContRow, .TotalPack = appo_PackFRL})

                                                    ' The counter goes up only for packets that were
                                                    ' actually sent, not for white-block skips.
                                                    appo_ContRow = appo_ContRow + 1

#End Region

                                                End If

                                            Next
                                        End If
                                    Next

                                    ' When the packet loop ends normally or through an abort,
                                    ' progress is reset to zero. The closing frames then follow:
                                    ' boot mode with the data sum, then the programming session,
                                    ' then the service session.
                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.ProgressPackUpgrade, .CurrentPack = 0, .TotalPack = appo_PackFRL})
                                    'chiusura COMUNICAZIONE 
                                    appo_Chk_sum = appo_lngSumTotal And 65535

                                    ' The boot-mode close frame carries the 16-bit data sum. The
                                    ' existing comment says it goes out in the Modbus length
                                    ' field.
                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSEBOOTMODE})

                                    ' This is the same sum frame used in the failure path, but
                                    ' here it is sent after all packets were processed.
                                    If FRW.PowerBus Then
                                        appo_InFrame = Nothing
                                        ReDim appo_OutFrameLo(0)
                                        ReDim appo_Tmp(3)
                                        appo_Tmp(0) = 101   'pkt count msb
                                        appo_Tmp(1) = 4  'pkt count lsb
                                        appo_Tmp(2) = appo_Chk_sum \ 256        'Nel campo length in ModBus INVIO LO SOMMATORIO DEI DATI per invio pacchetto
                                        appo_Tmp(3) = appo_Chk_sum And 255

                                        appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                        appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                    Else
                                        appo_InFrame = Nothing
                                        ReDim appo_Tmp(4)
                                        appo_Tmp(0) = appo_HW.AddressAction   'Func
                                        appo_Tmp(1) = 101   'pkt count msb
                                        appo_Tmp(2) = 4  'pkt count lsb
                                        appo_Tmp(3) = appo_Chk_sum \ 256        'Nel campo length in ModBus INVIO LO SOMMATORIO DEI DATI per invio pacchetto
                                        appo_Tmp(4) = appo_Chk_sum And 255

                                        appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                    End If
                                    appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                    If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSEPROGRAMMINGSESSION})

                                        If FRW.PowerBus Then
                                            appo_InFrame = Nothing
                                            ReDim appo_OutFrameLo(0)
                                            ReDim appo_Tmp(1)
                                            appo_Tmp(0) = 101   'pkt count msb
                                            appo_Tmp(1) = 1  'pkt count lsb

                                            appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                            appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                        Else
                                            appo_InFrame = Nothing
                                            ReDim appo_Tmp(2)
                                            appo_Tmp(0) = appo_HW.AddressAction   'Func
                                            appo_Tmp(1) = 101   'pkt count msb
                                            appo_Tmp(2) = 1  'pkt count lsb
                                            appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                        End If

                                        appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                        If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                            lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSESERVICESESSION})

                                            If FRW.PowerBus Then
                                                appo_InFrame = Nothing
                                                ReDim appo_OutFrameLo(0)
                                                ReDim appo_Tmp(1)
                                                appo_Tmp(0) = 100   'pkt count msb
                                                appo_Tmp(1) = 1  'pkt count lsb

                                                appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                                appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                            Else
                                                appo_InFrame = Nothing
                                                ReDim appo_Tmp(2)
                                                appo_Tmp(0) = appo_HW.AddressAction   'Func
                                                appo_Tmp(1) = 100   'pkt count msb
                                                appo_Tmp(2) = 1  'pkt count lsb
                                                appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                            End If

                                            ' Only an ACK to the final service-session close
                                            ' counts as success. The port is released, and the
                                            ' success report travels through e.Result to
                                            ' RunWorkerCompleted.
                                            If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                                lcProt.CleanUp()
                                                Return New CReport With {.Result = enResultAction.msgSuccess, .Descri = My.Resources.Resources.UPGRADEOK}
                                            Else
                                                Err.Raise(10001, , GetERRFromenSendDataResult(appo_Send, appo_InFrame))
                                            End If
                                        Else
                                            Err.Raise(10001, , GetERRFromenSendDataResult(appo_Send, appo_InFrame))
                                        End If
                                    Else
                                        Err.Raise(10001, , GetERRFromenSendDataResult(appo_Send, appo_InFrame))
                                    End If
                                Else
                                    ' This branch runs when boot mode was refused on LAN media. It
                                    ' closes the programming session and then the service session,
                                    ' and raises the error saved from the boot-mode answer.
                                    appo_Msg = GetERRFromenSendDataResult(appo_Send, appo_InFrame)
                                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSEPROGRAMMINGSESSION})
                                    If FRW.PowerBus Then
                                        appo_InFrame = Nothing
                                        ReDim appo_OutFrameLo(0)
                                        ReDim appo_Tmp(1)
                                        appo_Tmp(0) = 101   'pkt count msb
                                        appo_Tmp(1) = 1  'pkt count lsb

                                        appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                        appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                    Else
                                        appo_InFrame = Nothing
                                        ReDim appo_Tmp(2)
                                        appo_Tmp(0) = appo_HW.AddressAction   'Func
                                        appo_Tmp(1) = 101   'pkt count msb
                                        appo_Tmp(2) = 1  'pkt count lsb
                                        appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                    End If

                                    appo_Send = ModBusProt.enSendDataResult.enReturnACK
                                    If appo_Send = ModBusProt.enSendDataResult.enReturnACK Then
                                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSESERVICESESSION})

                                        If FRW.PowerBus Then
                                            appo_InFrame = Nothing
                                            ReDim appo_OutFrameLo(0)
                                            ReDim appo_Tmp(1)
                                            appo_Tmp(0) = 100   'pkt count msb
                                            appo_Tmp(1) = 1  'pkt count lsb

                                            appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                            appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                        Else
                                            appo_InFrame = Nothing
                                            ReDim appo_Tmp(2)
                                            appo_Tmp(0) = appo_HW.AddressAction   'Func
                                            appo_Tmp(1) = 100   'pkt count msb
                                            appo_Tmp(2) = 1  'pkt count lsb
                                            appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                        End If

                                    End If

                                    Err.Raise(10001, , appo_Msg)
                                End If
                            Else
                                ' This branch runs when the programming session was refused. Only
                                ' the service session is closed before the saved error is raised.
                                appo_Msg = GetERRFromenSendDataResult(appo_Send, appo_InFrame)
                                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.COMM_CLOSESERVICESESSION})

                                If FRW.PowerBus Then
                                    appo_InFrame = Nothing
                                    ReDim appo_OutFrameLo(0)
                                    ReDim appo_Tmp(1)
                                    appo_Tmp(0) = 100   'pkt count msb
                                    appo_Tmp(1) = 1  'pkt count lsb

                                    appo_Open = lcProt.MakeGatewayFrame(appo_HW.AddressAction, FRW.EMSFAddress, FRW.EMSFDeviceCode, appo_Tmp, appo_OutFrameLo)
                                    appo_Send = lcProt.SendFrame(appo_OutFrameLo, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHOGTW, appo_HW.Timeout_interframe)
                                Else
                                    appo_InFrame = Nothing
                                    ReDim appo_Tmp(2)
                                    appo_Tmp(0) = appo_HW.AddressAction   'Func
                                    appo_Tmp(1) = 100   'pkt count msb
                                    appo_Tmp(2) = 1  'pkt count lsb
                                    appo_Send = lcProt.SendFrame(appo_Tmp, appo_InFrame, ModBusProt.enSendFrameType.enTypeFrameECHO, appo_HW.Timeout_interframe)
                                End If


                                Err.Raise(10001, , appo_Msg)
                            End If
                        End If

                        lcProt.CleanUp()

                        appo_MsgOpen = GetERRFromenSendDataResult(appo_Send, appo_InFrame)
                        Return New CReport With {.Result = enResultAction.msgError, .Descri = appo_MsgOpen}
                    End If

                Catch ex As Exception
                    ' Every raised error and every driver exception ends here. The message is
                    ' logged and the port is released.
                    appo_Log = ex.Message
                    Ins2Log(appo_Log)
                    If lcProt IsNot Nothing Then
                        lcProt.CleanUp()
                    End If
                    ' If the user stopped the run, the localized abort message replaces the
                    ' message of the exception.
                    If lcAbort Then
                        Return New CReport With {.Result = enResultAction.msgError, .Descri = My.Resources.Resources.RETURN_ABORTUSER}
                    End If
                    Return New CReport With {.Result = enResultAction.msgError, .Descri = ex.Message}
                End Try
            End If
        Catch ex As Exception
            ' This outer Catch covers the setup before the hardware lookup, such as reading the
            ' packet size from the configuration or counting packets. It returns the exception
            ' message as an error report.
            Return New CReport With {.Result = enResultAction.msgError, .Descri = ex.Message}
        End Try
    End Function


    ''' <summary>
    ''' This is the message passed from the worker to the UI side. With ReportProgress it carries
    ''' either a trace line (TypeReport, Descri, Result) or a progress pair (CurrentPack,
    ''' TotalPack). As e.Result it carries the final outcome, where only Descri and Result are read.
    ''' </summary>
    Private Class CReport
        Public Enum enTypeReport
            ProgressPackUpgrade = 1    'pacchetti caricati
            TraceAttivity = 2          'trace attività
        End Enum
        ''' <summary>
        ''' The type defaults to progress, so every trace report has to set TypeReport explicitly.
        ''' Final reports returned as e.Result leave it at the default because RunWorkerCompleted
        ''' does not read it.
        ''' </summary>
        Public Property TypeReport As enTypeReport = enTypeReport.ProgressPackUpgrade
        Public Property CurrentPack As Integer = 0
        Public Property TotalPack As Integer = 0
        Public Property Descri As String = ""
        Public Property Result As enResultAction = enResultAction.msgInfo
    End Class

    ''' <summary>
    ''' This drives the old-device path through the ModBusProt driver. A Modbus write on the current
    ''' port puts the device into its loader. The port is then reopened at the chosen baud rate, an
    ''' erase byte is sent, and then every line of the MOT file as ASCII. Each step expects the
    ''' first byte of the answer to match a fixed value. Errors are raised and turned into an error
    ''' report by the Catch.
    ''' </summary>
    Private Function SendMOT(ByVal FRW As structFRWCoreOldIME) As CReport
        ' This starts as 10001 and becomes 10002 only when a MOT line fails. The Catch uses it to
        ' return msgErrorSedingMotFrame instead of the general msgError.
        Dim appo_errCode As Integer = 10001
        Dim appo_Log As String
        Dim appo_ContaRowsMot As Integer

        Try
            Dim appo_Msg As String = ""
            Dim appo_bAbort As Boolean = False

            appo_Log = "=========== START PROCEDURE ==========="
            Ins2Log(appo_Log)

            appo_Log = String.Format("Start SendMOT with DeviceAddress:{0} ObjectCode:{1} ForceNoChangeBaud:{2}", FRW.DeviceAddress, FRW.CodeObject, FRW.ForceNoChangeBaud)
            Ins2Log(appo_Log)

            appo_Log = String.Format("Start SendMOT with File MOT:{0}", FRW.PathMOT)
            Ins2Log(appo_Log)

            ' The hardware entry is looked up through the shared glID_HW set by
            ' RunActionOldDeviceIME. A missing entry raises "Device not found".
            Dim appo_HW As cInfo_HW = glXMLConf.Info_HWs(glID_HW)
            If appo_HW IsNot Nothing Then

                'Apertura COMUNICAZIONE
                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.INITHEX})


                'qui in caso di ripasso del baud devo recuperare l'informazione
                Dim appo_Parity As IO.Ports.Parity = IO.Ports.Parity.None
                Dim appo_configBaudRate As enBaudRate
                Dim appo_baudRate As Integer
                Dim appo_Byte As Integer   'byte del baudrate da passare
                Dim appo_ByteParity As Integer   'byte della parity da passare
                Dim appo_Open As Integer

                ' Normally the baud rate comes from the hardware's OLD_IME_BAUDRATE, and the
                ' device is told to switch to it. When ForceNoChangeBaud is set, the current
                ' BaudRate is used, so the device's speed stays as it is.
                If FRW.ForceNoChangeBaud = False Then
                    'calcolo della struttura bit e del byte da inviare su richiesta
                    appo_baudRate = FRW.Info_HW.OLD_IME_BAUDRATE
                Else
                    'in questo caso non dovrei ricevere il cambiamento
                    appo_baudRate = glBaudRate
                End If

                ' Only four rates are accepted, and each maps to an index from 0 to 3 plus the
                ' hardware's OLD_IME_BAUDRATE_Addend. For example, 19200 with an addend of 4 sends
                ' 6. The rates 57600 and 115200 fall into Case Else and stop the run.
                Select Case appo_baudRate
                    Case enBaudRate.Baud_4800
                        appo_configBaudRate = enBaudRate.Baud_4800
                        appo_Byte = 0 + FRW.Info_HW.OLD_IME_BAUDRATE_Addend
                    Case enBaudRate.Baud_9600
                        appo_configBaudRate = enBaudRate.Baud_9600
                        appo_Byte = 1 + FRW.Info_HW.OLD_IME_BAUDRATE_Addend
                    Case enBaudRate.Baud_19200
                        appo_configBaudRate = enBaudRate.Baud_19200
                        appo_Byte = 2 + FRW.Info_HW.OLD_IME_BAUDRATE_Addend
                    Case enBaudRate.Baud_38400
                        appo_configBaudRate = enBaudRate.Baud_38400
                        appo_Byte = 3 + FRW.Info_HW.OLD_IME_BAUDRATE_Addend
                    ' Err.Raise throws immediately, so the message text reaches the Catch as the
                    ' exception message.
                    Case Else
                        appo_Msg = "Configurated BaudRate not valid"
                        Err.Raise(10001, , appo_Msg)
                        Ins2Log(appo_Msg)
                End Select


                ' Each of the three accepted parity values sends 0 as the parity byte and reopens
                ' the port with no parity. Any other value raises an error.
                Select Case lcParity
                    Case enParity.Even
                        '2 ogni 2 bytes dati appare bit parita dispari inattivo-----Parity.Even
                        appo_ByteParity = 0
                        appo_Parity = IO.Ports.Parity.None
                    Case enParity.Odd
                        '3 ogni 2 bytes dati appare bit parita dispari attivo-----Parity.Odd
                        appo_ByteParity = 0
                        appo_Parity = IO.Ports.Parity.None
                    Case enParity.None
                        '0 nessun bit di parità Nella visulaizzazione INVIO SENZA PARITA'-----Parity.None
                        appo_ByteParity = 0
                        appo_Parity = IO.Ports.Parity.None
                    Case Else
                        appo_Msg = "Configurated Parity not valid"
                        Ins2Log(appo_Msg)
                        Err.Raise(10001, , appo_Msg)
                End Select

                appo_Log = String.Format("Input Parity:{0} send:{1}", lcParity, appo_ByteParity)
                Ins2Log(appo_Log)

                Dim appo_TransmitDataLo() As Byte     'chiamata ModBus
                Dim appo_ReceiveDataLo() As Byte      'risposte DEVICE

                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.CONF_DEVICE})

                ' Here the port is opened at the current baud rate and parity, because this is the
                ' speed at which the device takes the reset command.
                appo_Open = lcProt.InitCOM(glCommPort, CInt(glBaudRate), lcParity, cInfo_HW.enCommModality.RTU, appo_Msg)
                If appo_Open = False Then
                    Ins2Log(appo_Msg)
                    Err.Raise(10001, , appo_Msg)
                End If


                Dim appo_ExecuteResult As ModBusProt.enSendDataResult
                Dim appo_bOK As Boolean

                'SCRITTURA SINGOLO REGISTRO
                'Code 06
                'Passaggio in PROGRAM MODE PER LA TELECONTROLLATA 16|32
                'è usato per verificare la configurazione
                'forza a 4800 e SPACE
                ReDim appo_TransmitDataLo(14)
                ' This is a standard Modbus function 16 request (write multiple registers): the
                ' device address, the function code, the start register from OLD_IME_RESET_ADDRESS
                ' split big-endian, a quantity of 4 registers, a byte count of 8, then the eight
                ' data bytes. The data bytes are the five letters of RESET, the baud index, the
                ' parity byte and the OLD_IME_DELAY value.
                appo_ReceiveDataLo = Nothing
                appo_bOK = False

                ' The device address is a single byte, so values above 255 cannot be stored in it.
                appo_TransmitDataLo(0) = FRW.DeviceAddress    'ss
                ' The function code is written literally, and the register quantity (0 and 4) is
                ' followed by the byte count 8. Four 16-bit registers make eight bytes.
                appo_TransmitDataLo(1) = 16
                appo_TransmitDataLo(2) = FRW.Info_HW.OLD_IME_RESET_ADDRESS \ 256
                appo_TransmitDataLo(3) = FRW.Info_HW.OLD_IME_RESET_ADDRESS And 255
                appo_TransmitDataLo(4) = 0
                appo_TransmitDataLo(5) = 4
                appo_TransmitDataLo(6) = 8
                ' Asc gives the character code of each letter, so the five letters fill the first
                ' five of the eight data bytes.
                appo_TransmitDataLo(7) = Asc("R")
                appo_TransmitDataLo(8) = Asc("E")
                appo_TransmitDataLo(9) = Asc("S")
                appo_TransmitDataLo(10) = Asc("E")
                appo_TransmitDataLo(11) = Asc("T")
                ' This is the baud index worked out above. It tells the device which of the four
                ' speeds to use after the reset.
                appo_TransmitDataLo(12) = appo_Byte         'baudrate calcolato
                appo_TransmitDataLo(13) = appo_ByteParity   ' 0 is nparity, 1 is odd parity, 2 is even parity which implies that word length is 9 bit
                appo_TransmitDataLo(14) = FRW.Info_HW.OLD_IME_DELAY

                ' The hardware's OLD_IME_TIMEOUT_RESETFW is divided by 1000 before it is passed as
                ' the timeout. A configured 3000, for example, is passed as 3.
                appo_ExecuteResult = lcProt.SendFrame(appo_TransmitDataLo, appo_ReceiveDataLo, ModBusProt.enSendFrameType.enTypeFrameOldIME_1b, appo_HW.OLD_IME_TIMEOUT_RESETFW / 1000, True, False)

                If appo_ReceiveDataLo IsNot Nothing Then
                    If appo_ReceiveDataLo(0) = 89 Then appo_bOK = True
                End If

                If appo_bAbort Then
                    appo_bOK = True
                End If

                If appo_bOK = False Then
                    appo_Msg = "Error during setting device"
                    'Reported al init
                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = appo_Msg})

                    appo_bOK = True
                End If
                If appo_bOK = False Then
                    appo_Msg = "Error during setting device"
                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = appo_Msg})
                    Ins2Log(appo_Msg)
                    Err.Raise(10001, , appo_Msg)
                End If

                ' Thread.Sleep takes milliseconds, so OLD_IME_WAIT_RESETFW is the pause in
                ' milliseconds before the port is released.
                System.Threading.Thread.Sleep(appo_HW.OLD_IME_WAIT_RESETFW)

                'Code 0
                appo_Open = lcProt.CleanUp
                ' After the port is released, the code waits another half second before reopening
                ' it at the new settings.
                System.Threading.Thread.Sleep(500)

                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.ERASE_DEVICE})

                'Qui verifico se devo effettuare il cambio di baudrate
                If Not FRW.ForceNoChangeBaud Then
                    ' The port is reopened at the configured old-device rate unless the change is
                    ' suppressed. Either way it uses the parity chosen by the mapping above, which
                    ' is always None for accepted values.
                    appo_Open = lcProt.InitCOM(glCommPort, CInt(appo_configBaudRate), appo_Parity, cInfo_HW.enCommModality.RTU, appo_Msg)
                Else
                    appo_Open = lcProt.InitCOM(glCommPort, CInt(glBaudRate), appo_Parity, cInfo_HW.enCommModality.RTU, appo_Msg)
                End If
                If appo_Open = False Then
                    Ins2Log(appo_Msg)
                    Err.Raise(10001, , appo_Msg)
                End If

                '----Cancellazione Programma (9 block)
                ReDim appo_TransmitDataLo(0)
                appo_ReceiveDataLo = Nothing
                appo_bOK = False

                ' The erase request is a single ASCII "E" byte. Its timeout is
                ' OLD_IME_TIMEOUT_PROGRAMMINGCODE divided by 1000.
                appo_TransmitDataLo(0) = Asc("E")
                ' The answer is accepted when the first byte received matches the same fixed value
                ' checked after the reset.
                appo_ExecuteResult = lcProt.SendFrame(appo_TransmitDataLo, appo_ReceiveDataLo, ModBusProt.enSendFrameType.enTypeFrameOldIME_1b, appo_HW.OLD_IME_TIMEOUT_PROGRAMMINGCODE / 1000, True, True)
                If appo_ReceiveDataLo IsNot Nothing Then
                    If appo_ReceiveDataLo(0) = 89 Then appo_bOK = True
                End If
                If appo_bAbort Then
                    appo_bOK = True
                End If
                If appo_bOK = False Then
                    appo_Msg = "Error during erasing device"
                    Ins2Log(appo_Msg)
                    Err.Raise(10001, , appo_Msg)
                End If

                Threading.Thread.Sleep(500)



                lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.START_SEND_FRW})


                '----leggo tutte le linee del file mot e le invio in coda
                Dim ArrMot() As String
                ' The whole MOT file is read at once, and each line is sent as one frame in file
                ' order. An empty file raises "File MOT not valid" before anything is sent.
                ArrMot = System.IO.File.ReadAllLines(FRW.PathMOT)
                If ArrMot.Length > 0 Then

                    lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.TraceAttivity, .Result = enResultAction.msgInfo, .Descri = My.Resources.Resources.TOTAL_LINE_MOT & ArrMot.Length})

                    ' Line numbers start at 1. Each one is logged and reported as progress
                    ' together with the total line count.
                    For Each RowMot As String In ArrMot
                        appo_ContaRowsMot += 1
                        appo_Log = String.Format("Sending row file:{0} Value: {1}", appo_ContaRowsMot, RowMot)
                        Ins2Log(appo_Log)

                        lcBackgroundWorker.ReportProgress(0, New CReport With {.TypeReport = CReport.enTypeReport.ProgressPackUpgrade, .Result = enResultAction.msgInfo, .Descri = "Sending line", .CurrentPack = appo_ContaRowsMot, .TotalPack = ArrMot.Length})
                        'può essere perfettamente in stringa

                        appo_TransmitDataLo = Nothing
                        appo_ReceiveDataLo = Nothing
                        appo_bOK = False

                        ' Each line is sent as its ASCII bytes, with no line terminator added.
                        ' Characters outside ASCII are replaced by the encoder.
                        appo_TransmitDataLo = System.Text.Encoding.ASCII.GetBytes(RowMot)
                        ' The timeout for each line is OLD_IME_TIMEOUT_COM divided by 1000.
                        appo_ExecuteResult = lcProt.SendFrame(appo_TransmitDataLo, appo_ReceiveDataLo, ModBusProt.enSendFrameType.enTypeFrameOldIME_1b, appo_HW.OLD_IME_TIMEOUT_COM / 1000, True, True)
                        If appo_ReceiveDataLo IsNot Nothing Then
                            If appo_ReceiveDataLo(0) = 89 Then appo_bOK = True
                        End If
                        If appo_bAbort Then
                            appo_bOK = True
                        End If
                        If appo_bOK = False Then
                            appo_Msg = "Error during sending firmware to device"
                            Ins2Log(appo_Msg)
                            ' Error code 10002 tells the Catch that a data line failed, as opposed
                            ' to a setup step.
                            appo_errCode = 10002
                            Err.Raise(10002, , appo_Msg)
                        End If
                        ' A stop request is honoured only after the current line has been
                        ' accepted.
                        If lcAbort Then
                            appo_Msg = My.Resources.Resources.RETURN_ABORTUSER
                            Ins2Log(appo_Msg)
                            Err.Raise(10001, , appo_Msg)
                        End If

                        ' This pause between lines lasts OLD_IME_FRAME_INTERVAL milliseconds.
                        System.Threading.Thread.Sleep(appo_HW.OLD_IME_FRAME_INTERVAL)
                    Next RowMot
                Else
                    appo_Msg = "File MOT not valid"
                    Ins2Log(appo_Msg)
                    Err.Raise(10001, , appo_Msg)
                End If

                '----Uscita dalla procedura
                appo_Open = lcProt.CleanUp


                ' After the last line, the port is released and success is returned.
                ' RunWorkerCompleted may then wait out lcTimeout_resetFW, the value last set by a
                ' HEX run.
                Return New CReport With {.Result = enResultAction.msgSuccess, .Descri = My.Resources.Resources.UPGRADEOK}
            Else
                appo_Msg = "Device not found"
                Ins2Log(appo_Msg)

                Err.Raise(10001, , appo_Msg)
            End If

        Catch ex As Exception

            appo_Log = ex.Message
            Ins2Log(appo_Log)
            If lcProt IsNot Nothing Then
                lcProt.CleanUp()
            End If
            ' 10001 covers setup and abort failures. Anything else, which here means a rejected
            ' MOT line, gets the separate result code.
            If appo_errCode = 10001 Then
                Return New CReport With {.Result = enResultAction.msgError, .Descri = ex.Message}
            Else
                Return New CReport With {.Result = enResultAction.msgErrorSedingMotFrame, .Descri = ex.Message}
            End If
        End Try

    End Function

    ''' <summary>
    ''' BackgroundWorker raises this event in the synchronization context that was current when the
    ''' run started, so listeners to the COM events normally run on the caller's thread. The
    ''' UserState CReport decides which of the two public events is raised.
    ''' </summary>
    Private Sub lcBackgroundWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles lcBackgroundWorker.ProgressChanged
        Try

            ' Every ReportProgress call in this class passes a CReport, so the assignment from
            ' Object succeeds. A different payload would throw, and the error would only be
            ' written to the debug output.
            Dim appo_ProgReport As CReport = e.UserState
            Select Case appo_ProgReport.TypeReport
                Case CReport.enTypeReport.TraceAttivity
                    RaiseEvent TraceActivity(appo_ProgReport.Descri, appo_ProgReport.Result)
                Case CReport.enTypeReport.ProgressPackUpgrade
                    RaiseEvent ProgressPackUpgrade(appo_ProgReport.CurrentPack, appo_ProgReport.TotalPack)
            End Select
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This turns the worker's CReport into the final TraceActivity event. On success it first
    ''' waits for the hardware's reset time. An abort overrides the result, and afterwards the
    ''' screensaver is switched back on if it was active when the run started.
    ''' </summary>
    Private Sub lcBackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles lcBackgroundWorker.RunWorkerCompleted
        Try

            Dim appo_Rep As CReport = e.Result

            ' The pause happens only after a successful upgrade, because the device is then
            ' restarting.
            If appo_Rep.Result = enResultAction.msgSuccess Then
                ' This is in seconds, through LocalWaitFor, and the wait ends early if StopUpgrade
                ' is called during it.
                If lcTimeout_resetFW > 0 Then
                    'LocalWaitFor aspetto timeout_resetFW
                    LocalWaitFor(lcTimeout_resetFW)
                End If
            End If

            ' An abort replaces any result, including success. SendHEX exits its packet loop on
            ' abort but still sends the closing frames, and it would report success otherwise.
            If lcAbort Then
                appo_Rep.Descri = My.Resources.RETURN_ABORTUSER
                appo_Rep.Result = enResultAction.msgError
            End If
            ' This is the only place where the final outcome reaches the caller. The RunAction
            ' methods themselves return as soon as the worker starts.
            RaiseEvent TraceActivity(appo_Rep.Descri, appo_Rep.Result)

            ' Only Active triggers the restore. The shared state is not reset to Undefined, so
            ' later runs skip the screensaver check in the RunAction methods.
            Select Case glScreenSaverState
                Case enScreenSaverState.Active
                    Dim appo_strmsg As String
                    appo_strmsg = "Riattivazione screensaver"
                    Ins2Log(appo_strmsg)

                    Dim appo_stateScreenSaver As Boolean
                    appo_stateScreenSaver = SetScreenSaverState(True, False)
                    appo_strmsg = "Esito riattivazione screensaver:" & appo_stateScreenSaver
                    Ins2Log(appo_strmsg)

                Case Else
                    'niente
            End Select

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This waits Pausa seconds, measured with Timer, while pumping messages every 10 ms. It
    ''' returns early when lcAbort becomes True.
    ''' </summary>
    Public Sub LocalWaitFor(ByVal Pausa As Integer)
        Dim appo_TimeWaiting As Double = 0

        ' Any runtime error inside the wait is skipped, so the loop keeps going instead of
        ' throwing to RunWorkerCompleted.
        On Error Resume Next

        appo_TimeWaiting = Timer
        ' The test is strictly greater than. For example, Pausa 5 from a start at 1000.2 ends on
        ' the first check after 1005.2.
        Do Until Timer > appo_TimeWaiting + Pausa
            ' The midnight wrap correction is the same one used in SendHEX: the start is moved
            ' back by a day's seconds so that the end time stays comparable.
            If Timer < appo_TimeWaiting Then appo_TimeWaiting = appo_TimeWaiting - 86400    'mezzanotte: Timer riparte da 0
            System.Threading.Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()
            ' Abort is checked on every pass, so StopUpgrade cuts the reset pause short.
            If lcAbort Then Exit Do
        Loop
    End Sub

#End Region


#End Region

#Region "VARIABILI PRIVATE"
    'RunAction
    Private Structure structFRWCore            'EVO
        ''' <summary>
        ''' This is the worker argument for the HEX path, filled by RunActionWithBooloaderVersion
        ''' and read only by SendHEX. Because it is a structure, SendHEX works on its own copy, so
        ''' clearing EVO for version 0.0.0 does not change the caller's value.
        ''' </summary>
        Public ID_FRW As Integer
        Public CodeObject As Integer
        Public Filler As Integer
        ''' <summary>
        ''' EVO chooses the reset step in SendHEX: 2 means a reset followed by port removal and
        ''' reinsertion, 4 means a reset within the connection, and any other value skips the reset.
        ''' </summary>
        Public EVO As Integer
        Public vMajDevice As Integer        'versione dove si trova il core
        Public vMinDevice As Integer
        Public vBuildDevice As Integer
        Public ID_HW As String
        Public PowerBus As Boolean
        ''' <summary>
        ''' The device address and device code are used only by MakeGatewayFrame when PowerBus is
        ''' set.
        ''' </summary>
        Public EMSFAddress As Byte
        Public EMSFDeviceCode As Integer
        ''' <summary>
        ''' These are the sorted memory blocks. Blocks whose minADD is &amp;HFFFFFFFF are neither
        ''' counted nor sent.
        ''' </summary>
        Public StructImageHEX() As structImageHEX
        Public Firmware As cFirmware
        ''' <summary>
        ''' A nonzero value lets a block's last packet go out at its real length and switches on the
        ''' dynamic packet size from the hardware entry.
        ''' </summary>
        Public ENABLEDFRAMEDYNAMIC As Integer
    End Structure

    ''' <summary>
    ''' This is the worker argument for the MOT path, filled by RunActionOldDeviceIME and read by
    ''' SendMOT.
    ''' </summary>
    Private Structure structFRWCoreOldIME
        Public ID_FRW As Integer
        Public CodeObject As Integer
        Public PathMOT As String
        Public DeviceAddress As Integer
        Public Info_HW As cInfo_HW
        ''' <summary>
        ''' When set, the reset request carries the current baud index, and the port is reopened at
        ''' the current BaudRate instead of OLD_IME_BAUDRATE.
        ''' </summary>
        Public ForceNoChangeBaud As Boolean
    End Structure


#End Region

#Region "ENUM"

    ''' <summary>
    ''' These are the results of Init. The members from Success up to ErrorWrongIPAddress number
    ''' from 0 in order. GeneralError is fixed at 100 so it stays apart if more codes are added.
    ''' </summary>
    Public Enum enInit As Integer
        Success
        ComPortError
        ErrorPathLogging
        ErrorPathWorking
        ErrorFileXMLNotExist
        ErrorDuringReadFIleXML
        ErrorWrongIPAddress
        ''' <summary>
        ''' This is returned only when an exception escapes the checks.
        ''' </summary>
        GeneralError = 100
    End Enum

    ''' <summary>
    ''' These are the immediate results of the RunAction methods. Success means only that the worker
    ''' was started; the upgrade outcome comes later through TraceActivity.
    ''' </summary>
    Public Enum enRunActionResult As Integer
        Success
        ErrorID_FRWNotFound
        ErrorComNotOpen
        ErrorVersionWrong
        ErrorID_FRW
        ErrorBootLoaderVersionWrong
        ErrorFirmwaresNumberWrong
        ErrorEVOParameterWrong
        ErrorMotFileNotFound
        ErrorGeneric = 100
    End Enum

    ''' <summary>
    ''' This is the result carried in CReport and passed through TraceActivity. Values start at 1.
    ''' msgErrorSedingMotFrame is returned only by SendMOT when a MOT line is refused.
    ''' </summary>
    Public Enum enResultAction As Integer
        msgInfo = 1
        msgError = 2
        msgSuccess = 3
        ''' <summary>
        ''' This separates a failure during the MOT data transfer from a setup failure, so a caller
        ''' can tell them apart.
        ''' </summary>
        msgErrorSedingMotFrame = 4
    End Enum


    ''' <summary>
    ''' The numbers must match ModGen.enMediaType, because MediaType converts between the two by
    ''' value. MediaLan is 2, not 1.
    ''' </summary>
    Public Enum enMediaType As Integer
        MediaCOM
        MediaLan = 2
    End Enum

    ''' <summary>
    ''' Each member's value is the bit rate itself. InitCOM receives it through CInt, and SendMOT
    ''' matches the numbers from the configuration against these members.
    ''' </summary>
    Public Enum enBaudRate As Integer
        Baud_4800 = 4800
        Baud_9600 = 9600
        Baud_19200 = 19200
        Baud_38400 = 38400
        Baud_57600 = 57600
        Baud_115200 = 115200
    End Enum

    ''' <summary>
    ''' None is 0, which is also the default of a new field, so an unset parity means no parity.
    ''' </summary>
    Public Enum enParity As Integer
        None
        Odd
        Even
    End Enum

    ''' <summary>
    ''' RTU is 1, so zero stays free as the "unset" value that the ProtocolMode setter replaces.
    ''' </summary>
    Public Enum enProtocolMode As Integer
        RTU = 1
    End Enum

    ''' <summary>
    ''' This enum is Friend, so it is visible only inside this assembly. Each member has an explicit
    ''' value starting at AlwaysOK, which is 0.
    ''' </summary>
    Friend Enum enBrand As Integer
        AlwaysOK = 0
        BrandCalravia = 1
        BrandCalberix = 2
        BrandKontaktor = 3
        BrandGe = 4
        BrandEvreRio = 5
        BrandIME = 6
    End Enum


#End Region

End Class
