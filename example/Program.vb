' Example: a caller's part for both libraries.
'   Example crypt <text> <key>                 encrypts the text with the key, decrypts it, prints both
'   Example init|hex|mot name=value ...        sets UPDFRW's properties, calls Init and, for hex or mot, the upgrade
'     settings:  conf= media=lan|com ip= port= com= baud= parity=0|1|2 stopbit= log=<folder> work=<folder>
'     hex:       file= id= version=Maj.Min.Build [boot=Maj.Min.Build] object= interface= device=
'     mot:       file= id= object= device= nochangebaud=0|1
Imports BTCrypt
Imports NORTETRO

Module Program
    Private WithEvents lcUpd As UPDFRW
    ''' <summary>
    ''' Set by the TraceActivity handler when a final result arrives; Main blocks on it after a
    ''' successful RunAction.
    ''' </summary>
    Private lcDone As New Threading.ManualResetEvent(False)
    Private lcResult As UPDFRW.enResultAction

    Function Main(ByVal Args() As String) As Integer
        ' Prints the text encrypted with the key, then that result decrypted again, to show the
        ' round trip.
        If Args(0) = "crypt" Then
            Dim appo_Crypt As New Crypt
            Dim appo_Crypted As String = appo_Crypt.CryptData(Args(1), Args(2))
            Console.WriteLine("encrypted: " & appo_Crypted)
            Console.WriteLine("decrypted: " & appo_Crypt.DecryptData(appo_Crypted, Args(2)))
            Return 0
        End If

        ' Defaults, replaced by name=value arguments given after the mode.
        Dim appo_Opt As New Dictionary(Of String, String) From {{"conf", "NORTETRO/conf/Devices.xml"}, {"media", "lan"}, {"ip", ""}, {"port", "0"},
            {"com", "0"}, {"baud", "38400"}, {"parity", "0"}, {"stopbit", "1"}, {"log", ""}, {"work", "."}, {"nochangebaud", "1"}}
        For Each appo_Arg As String In Args.Skip(1)
            ' Splits at the first "=", so "file=a=b.hex" stores "a=b.hex" under file; an argument
            ' without "=" is stored as both name and value.
            appo_Opt(appo_Arg.Split("="c)(0)) = appo_Arg.Substring(appo_Arg.IndexOf("="c) + 1)
        Next

        ' Logging is switched on exactly when a log folder is given.
        lcUpd = New UPDFRW With {.UICulture = "EN", .FileXMLConf = appo_Opt("conf"),
            .MediaType = If(appo_Opt("media") = "com", UPDFRW.enMediaType.MediaCOM, UPDFRW.enMediaType.MediaLan),
            .IPAddress = appo_Opt("ip"), .IPPortModBus = CInt(appo_Opt("port")), .CommPort = CInt(appo_Opt("com")),
            .BaudRate = CType(CInt(appo_Opt("baud")), UPDFRW.enBaudRate), .Parity = CType(CInt(appo_Opt("parity")), UPDFRW.enParity),
            .StopBit = CInt(appo_Opt("stopbit")), .PathLogging = appo_Opt("log"), .Logging = appo_Opt("log") <> "",
            .PathCommonApplicationData = appo_Opt("work")}
        Dim appo_Init As UPDFRW.enInit = lcUpd.Init()
        Console.WriteLine("Init: " & appo_Init.ToString)
        ' In init mode the exit code is 0 only for enInit.Success.
        If Args(0) = "init" Then Return If(appo_Init = UPDFRW.enInit.Success, 0, 1)

        Dim appo_Run As UPDFRW.enRunActionResult
        ' mot takes the old IME path; otherwise a boot= argument selects the call that also takes
        ' the bootloader version.
        If Args(0) = "mot" Then
            appo_Run = lcUpd.RunActionOldDeviceIME(CInt(appo_Opt("id")), appo_Opt("file"), CInt(appo_Opt("object")), CInt(appo_Opt("device")), appo_Opt("nochangebaud") = "1")
        ElseIf appo_Opt.ContainsKey("boot") Then
            appo_Run = lcUpd.RunActionWithBooloaderVersion(CInt(appo_Opt("id")), appo_Opt("version"), appo_Opt("boot"), appo_Opt("file"), CInt(appo_Opt("object")), CInt(appo_Opt("interface")), CInt(appo_Opt("device")))
        Else
            appo_Run = lcUpd.RunAction(CInt(appo_Opt("id")), appo_Opt("version"), appo_Opt("file"), CInt(appo_Opt("object")), CInt(appo_Opt("interface")), CInt(appo_Opt("device")))
        End If
        Console.WriteLine("RunAction: " & appo_Run.ToString)
        ' Success only means the upgrade started; its outcome arrives through TraceActivity.
        If appo_Run <> UPDFRW.enRunActionResult.Success Then Return 1

        ' Waits until the handler sets lcDone; lcResult is written before Set, so here it holds
        ' the final result.
        lcDone.WaitOne()
        Return If(lcResult = UPDFRW.enResultAction.msgSuccess, 0, 1)
    End Function

    Private Sub lcUpd_TraceActivity(ByVal Description As String, ByVal Result As UPDFRW.enResultAction) Handles lcUpd.TraceActivity
        Console.WriteLine("{0}: {1}", Result, Description)
        ' msgInfo lines are only printed; any other result is taken as the end of the action.
        If Result <> UPDFRW.enResultAction.msgInfo Then
            lcResult = Result
            lcDone.Set()
        End If
    End Sub

    Private Sub lcUpd_ProgressPackUpgrade(ByVal CurrentPack As Integer, ByVal TotalPack As Integer) Handles lcUpd.ProgressPackUpgrade
        Console.WriteLine("packet {0} of {1}", CurrentPack, TotalPack)
    End Sub
End Module
