'configurazione dei dispositivi letta dal file XML (ModGen.ReadXMLConf)
Public Class cXMLConf
    Private lcInfo_HWs As New Dictionary(Of String, cInfo_HW)

    'Nothing se l'ObjectCode non è in configurazione
    Public ReadOnly Property Info_HWs(ByVal ID_HW As String) As cInfo_HW
        Get
            If lcInfo_HWs.ContainsKey(ID_HW) Then Return lcInfo_HWs(ID_HW)
            Return Nothing
        End Get
    End Property

    Public Sub Add(ByVal Info_HW As cInfo_HW)
        lcInfo_HWs(Info_HW.ID_HW) = Info_HW
    End Sub
End Class

Public Class cInfo_HW
    Public Enum enCommModality As Integer
        RTU = 1
    End Enum

    Public Property ID_HW As String = ""
    Public Property Firmwares As New Dictionary(Of String, cFirmware)
    Public Property Retry_frame As Integer = 1
    Public Property IME_DEVICE As Integer
    Public Property POWERBUS As Integer
    Public Property IME_NUMBYTE_FRW_SERIAL As Integer = 32
    Public Property PROTOCOL_DYNAMIC_NUMBYTE As Integer

    'secondi
    Public Property Timeout_resetFW As Integer
    Public Property Timeout_interframe As Integer = 1
    Public Property Timeout_ProgrammingCode As Integer = 1
    Public Property Timeout_COM As Integer = 1
    Public Property Timeout_Boot_mode_Session As Integer = 1

    'dispositivi IME vecchi; tempi in millisecondi
    Public Property OLD_IME_BAUDRATE As Integer = 4800
    Public Property OLD_IME_BAUDRATE_Addend As Integer
    Public Property OLD_IME_DELAY As Integer
    Public Property OLD_IME_RESET_ADDRESS As Integer
    Public Property OLD_IME_TIMEOUT_RESETFW As Integer = 1000
    Public Property OLD_IME_TIMEOUT_PROGRAMMINGCODE As Integer = 1000
    Public Property OLD_IME_TIMEOUT_COM As Integer = 1000
    Public Property OLD_IME_WAIT_RESETFW As Integer
    Public Property OLD_IME_FRAME_INTERVAL As Integer

    'indirizzo a cui si inviano le trame, impostato da RunAction
    Public Property AddressAction As Integer
End Class

Public Class cFirmware
    Public Property ID_FRW As Integer
    Public Property Filler As Integer = &HFF
    Public Property FirmwareBootloaderVersions As New List(Of cFirmwareBootloaderVersion)
    Public Property WhiteBlocks As New ArrayList      'di cWhiteBlocks
End Class

'EVO e ENABLEDFRAMEDYNAMIC per la versione di bootloader Maj.Min.Build
Public Class cFirmwareBootloaderVersion
    Public Property Maj As Integer
    Public Property Min As Integer
    Public Property Build As Integer
    Public Property EVO As Integer
    Public Property ENABLEDFRAMEDYNAMIC As Integer
End Class

'intervallo di indirizzi che SendHEX non invia
Public Class cWhiteBlocks
    Public Property Startblk As Long
    Public Property Endblk As Long
End Class
