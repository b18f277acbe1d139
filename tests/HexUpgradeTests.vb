Imports System.Collections.Generic
Imports Xunit

'RunAction and RunActionWithBooloaderVersion over TCP against the stand-in device
Public Class HexUpgradeTests
    ''' <summary>
    ''' Block1 and Block2 leave a gap from 100 to &amp;H1FF, while Block200 is one 200-byte block at
    ''' 0.
    ''' </summary>
    Private Shared ReadOnly Block1 As New KeyValuePair(Of Integer, Byte())(0, Harness.Bytes(100, 1))
    Private Shared ReadOnly Block2 As New KeyValuePair(Of Integer, Byte())(&H200, Harness.Bytes(40, 2))
    Private Shared ReadOnly Block200 As New KeyValuePair(Of Integer, Byte())(0, Harness.Bytes(200, 3))

    ''' <summary>
    ''' Sent is the highest CurrentPack reported, and Packets is the TotalPack that every event must
    ''' carry; the two differ when packets are skipped.
    ''' </summary>
    Public Shared Sub AssertSuccess(ByVal H As Harness, ByVal Sent As Integer, ByVal Packets As Integer)
        Assert.Equal(UPDFRW.enResultAction.msgSuccess, H.FinalResult)
        Assert.Equal("Upgrade completed", H.FinalText)
        Assert.Equal(Sent, H.Progress.Max(Function(p) p(0)))
        Assert.All(H.Progress, Sub(p) Assert.Equal(Packets, p(1)))
    End Sub

    <Fact>
    Public Sub UpgradeWritesTheHexImageIntoTheDevice()
        Using appo_H As New Harness
            Dim appo_Hex As String = appo_H.WriteHex(Block1, Block2)
            appo_H.Run(Function(u) u.RunAction(1, "1.2.3", appo_Hex, 100, 1, 7))
            ' Six packets: four cover the 100 bytes of Block1 and two cover the 40 bytes of
            ' Block2, and the image ends at &H240, 64 bytes past the start of Block2.
            AssertSuccess(appo_H, 6, 6)
            ' Sorting makes the check independent of trace order while still requiring each
            ' description exactly once.
            Assert.Equal({"Closing boot mode", "Closing programming session", "Closing service session", "Opening boot mode", "Opening communication",
                          "Opening programming session", "Opening service session", "Sending firmware packets", "Upgrade completed"}, appo_H.Traces.OrderBy(Function(t) t))
            'ultimo pacchetto di ogni blocco completato con il Filler
            Assert.Equal(Harness.Erased(&H240, Block1, Block2), IO.File.ReadAllBytes(appo_H.ImagePath))
            Assert.Contains("Start ActionUpgrade", appo_H.Log)
            Assert.Contains("TX 01-65-03-00-06-20-00-00-02-20", appo_H.Log)
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeGoesThroughThePowerBusGateway()
        Using appo_H As New Harness
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(Block1, Block2), 200, 1, 7))
            AssertSuccess(appo_H, 6, 6)
            Assert.Equal(Harness.Erased(&H240, Block1, Block2), IO.File.ReadAllBytes(appo_H.ImagePath))
            ' The image and the packet count are the same as for device 100; only the logged frame
            ' differs.
            Assert.Contains("TX 01-66-07-00-00-00-C8-00-2B-65-03-00-01-20", appo_H.Log)
        End Using
    End Sub

    <Fact>
    Public Sub ImeDeviceGetsOneImageInPacketsOfItsSize()
        Using appo_H As New Harness
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(Block1, Block2), 300, 1, 7))
            ' Here the blocks go as one image from 0 to &H240: 576 bytes in 64-byte packets make
            ' nine, with the gap included.
            AssertSuccess(appo_H, 9, 9)
            Assert.Equal(Harness.Erased(&H240, Block1, Block2), IO.File.ReadAllBytes(appo_H.ImagePath))
            Assert.Contains("INVIO FIRMWARE CON NUMBYTE:64", appo_H.Log)
        End Using
    End Sub

    <Fact>
    Public Sub DynamicFrameSendsAShortLastPacketAndWhiteBlocksAreSkipped()
        Using appo_H As New Harness
            appo_H.Run(Function(u) u.RunAction(3, "1.0.0", appo_H.WriteHex(Block200), 100, 1, 7))
            ' Five 48-byte packets cover the 200 bytes (0-47, 48-95, 96-143, 144-191, 192-199),
            ' but only two are sent; the image stays 200 bytes long, so the last packet is short,
            ' and bytes 48 to 191 remain erased.
            AssertSuccess(appo_H, 2, 5)
            Dim appo_Expected() As Byte = Harness.Erased(200, Block200)
            'il pacchetto 144-191 comincia dove comincia il blocco bianco 144-150 e lo contiene
            For appo_i As Integer = 48 To 191
                appo_Expected(appo_i) = 255
            Next
            Assert.Equal(appo_Expected, IO.File.ReadAllBytes(appo_H.ImagePath))
            Assert.Contains("memory written", appo_H.DeviceOutput.ToString)
            Assert.Contains(", 2 packets", appo_H.DeviceOutput.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub BootloaderVersionChoosesEvoAndDynamicFrame()
        Using appo_H As New Harness
            ' With bootloader version 2.0.0, device 2 resets and sends 5 packets, with no padding
            ' past 200 bytes.
            appo_H.Run(Function(u) u.RunActionWithBooloaderVersion(2, "1.0.0", "2.0.0", appo_H.WriteHex(Block200), 100, 1, 7))
            AssertSuccess(appo_H, 5, 5)
            Assert.Contains("Resetting device", appo_H.Traces)
            Assert.Equal(Harness.Erased(200, Block200), IO.File.ReadAllBytes(appo_H.ImagePath))
        End Using
        Using appo_H As New Harness
            ' Without a bootloader version, the same device sends 7 packets with no reset, and the
            ' 200 bytes are padded to 224.
            appo_H.Run(Function(u) u.RunAction(2, "1.0.0", appo_H.WriteHex(Block200), 100, 1, 7))
            AssertSuccess(appo_H, 7, 7)
            Assert.DoesNotContain("Resetting device", appo_H.Traces)
            Assert.Equal(Harness.Erased(224, Block200), IO.File.ReadAllBytes(appo_H.ImagePath))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedPacketIsSentAgainAndTheUpgradeGoesOn()
        Using appo_H As New Harness("--refuse 3")
            ' Packet 3 is refused and sent again, and the image still ends up as seven packets'
            ' worth, 224 bytes.
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(Block200), 100, 1, 7))
            Assert.Equal(UPDFRW.enResultAction.msgSuccess, appo_H.FinalResult)
            Assert.Contains("packet 3 refused, last OK 2", appo_H.DeviceOutput.ToString)
            Assert.Equal(Harness.Erased(224, Block200), IO.File.ReadAllBytes(appo_H.ImagePath))
        End Using
        'primo pacchetto del secondo blocco rifiutato: si riprende da lì, non dall'offset del contatore
        Using appo_H As New Harness("--refuse 5")
            ' Block1 takes packets 1 to 4, so packet 5 is the first of Block2, and the resend must
            ' write at &H200 rather than at byte 128.
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(Block1, Block2), 100, 1, 7))
            Assert.Equal(UPDFRW.enResultAction.msgSuccess, appo_H.FinalResult)
            Assert.Contains("packet 5 refused, last OK 4", appo_H.DeviceOutput.ToString)
            Assert.Equal(Harness.Erased(&H240, Block1, Block2), IO.File.ReadAllBytes(appo_H.ImagePath))
        End Using
    End Sub

    <Fact>
    Public Sub StopUpgradeEndsTheRunAsAbortedByTheUser()
        Using appo_H As New Harness
            Dim appo_Stop As Boolean = True
            ' The lambda reads appo_Stop by reference, so clearing it later disables the stop;
            ' while it is set, the lambda calls StopUpgrade on every progress event.
            AddHandler appo_H.Upd.ProgressPackUpgrade, Sub(c, t) If appo_Stop Then appo_H.Upd.StopUpgrade()
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(New KeyValuePair(Of Integer, Byte())(0, Harness.Bytes(16384, 4))), 100, 1, 7))
            Assert.Equal(UPDFRW.enResultAction.msgError, appo_H.FinalResult)
            Assert.Equal("Upgrade aborted by the user", appo_H.FinalText)
            ' 16384 bytes need 512 packets, so a highest CurrentPack below 512 shows that the run
            ' ended early.
            Assert.True(appo_H.Progress.Max(Function(p) p(0)) < 512)
            'l'upgrade seguente, senza un nuovo Init, va fino in fondo
            appo_Stop = False
            ' WithInit False: the stopped run must leave the object ready for another RunAction.
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(Block1), 100, 1, 7), False)
            Assert.Equal(UPDFRW.enResultAction.msgSuccess, appo_H.FinalResult)
            Assert.Equal(Harness.Erased(128, Block1), IO.File.ReadAllBytes(appo_H.ImagePath))
        End Using
    End Sub

    <Fact>
    Public Sub RunActionReturnCodes()
        Using appo_H As New Harness
            Assert.Equal(UPDFRW.enInit.Success, appo_H.Upd.Init())
            Dim appo_Hex As String = appo_H.WriteHex(Block1)
            ' These calls fail before any run starts, so their results are read directly without
            ' Run: 999 is not a configured device ID, 9 is an invalid first argument, and 1.0 and
            ' 2 are rejected version strings.
            Assert.Equal(UPDFRW.enRunActionResult.ErrorID_FRWNotFound, appo_H.Upd.RunAction(1, "1.0.0", appo_Hex, 999, 1, 7))
            Assert.Equal(UPDFRW.enRunActionResult.ErrorID_FRW, appo_H.Upd.RunAction(9, "1.0.0", appo_Hex, 100, 1, 7))
            Assert.Equal(UPDFRW.enRunActionResult.ErrorVersionWrong, appo_H.Upd.RunAction(1, "1.0", appo_Hex, 100, 1, 7))
            Assert.Equal(UPDFRW.enRunActionResult.ErrorBootLoaderVersionWrong, appo_H.Upd.RunActionWithBooloaderVersion(2, "1.0.0", "2", appo_Hex, 100, 1, 7))
            IO.File.WriteAllText(appo_Hex, ":10000000")
            ' A file that holds only a truncated record still yields ErrorComNotOpen.
            Assert.Equal(UPDFRW.enRunActionResult.ErrorComNotOpen, appo_H.Upd.RunAction(1, "1.0.0", appo_Hex, 100, 1, 7))
        End Using
        ' With no device process, nothing listens on Port, so the connection cannot open.
        Using appo_H As New Harness(Nothing)
            Assert.Equal(UPDFRW.enInit.Success, appo_H.Upd.Init())
            Assert.Equal(UPDFRW.enRunActionResult.ErrorComNotOpen, appo_H.Upd.RunAction(1, "1.0.0", appo_H.WriteHex(Block1), 100, 1, 7))
        End Using
    End Sub
End Class
