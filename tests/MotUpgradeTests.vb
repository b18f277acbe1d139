Imports Xunit

'RunActionOldDeviceIME over TCP against the stand-in device
Public Class MotUpgradeTests
    ''' <summary>
    ''' 64 bytes make four 16-byte S1 lines, which with S0 and S9 gives six lines.
    ''' </summary>
    Private Shared ReadOnly Data() As Byte = Harness.Bytes(64, 5)

    <Fact>
    Public Sub UpgradeWritesTheSRecordDataIntoTheOldImeDevice()
        Using appo_H As New Harness
            appo_H.Run(Function(u) u.RunActionOldDeviceIME(2, appo_H.WriteMot(&H1000, Data), 300, 1, False))
            Assert.Equal(UPDFRW.enResultAction.msgSuccess, appo_H.FinalResult)
            Assert.Equal("Upgrade completed", appo_H.FinalText)
            Assert.Equal({"Configuring device", "Erasing device", "Lines in MOT file: 6", "Opening communication", "Sending firmware", "Upgrade completed"},
                         appo_H.Traces.OrderBy(Function(t) t))
            ' There is one progress event per file line, S0 and S9 included, numbered 1 to 6.
            Assert.Equal(Enumerable.Range(1, 6), appo_H.Progress.Select(Function(p) p(0)).OrderBy(Function(c) c))
            ' The image holds just the 64 data bytes, with no erased padding.
            Assert.Equal(Data, IO.File.ReadAllBytes(appo_H.ImagePath))
            Assert.Contains("old IME reset: baud byte 1, parity byte 0, delay 10", appo_H.DeviceOutput.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub RunActionOldDeviceImeReturnCodesAndRefusedLine()
        Using appo_H As New Harness
            Assert.Equal(UPDFRW.enInit.Success, appo_H.Upd.Init())
            Dim appo_Mot As String = appo_H.WriteMot(&H1000, Data)
            ' These result codes come back at once: 9 is an invalid first argument, device 100
            ' with first argument 2 gives a wrong firmware number, and first argument 1 with
            ' device 300 gives a wrong EVO parameter.
            Assert.Equal(UPDFRW.enRunActionResult.ErrorID_FRW, appo_H.Upd.RunActionOldDeviceIME(9, appo_Mot, 300, 1, True))
            Assert.Equal(UPDFRW.enRunActionResult.ErrorFirmwaresNumberWrong, appo_H.Upd.RunActionOldDeviceIME(2, appo_Mot, 100, 1, True))
            Assert.Equal(UPDFRW.enRunActionResult.ErrorEVOParameterWrong, appo_H.Upd.RunActionOldDeviceIME(1, appo_Mot, 300, 1, True))
            Assert.Equal(UPDFRW.enRunActionResult.ErrorMotFileNotFound, appo_H.Upd.RunActionOldDeviceIME(2, appo_Mot & ".none", 300, 1, True))

            Dim appo_Lines() As String = IO.File.ReadAllLines(appo_Mot)
            appo_Lines(2) = appo_Lines(2).Substring(0, appo_Lines(2).Length - 2) & "00"
            IO.File.WriteAllLines(appo_Mot, appo_Lines)
            appo_H.Run(Function(u) u.RunActionOldDeviceIME(2, appo_Mot, 300, 1, True))
            Assert.Equal(UPDFRW.enResultAction.msgErrorSedingMotFrame, appo_H.FinalResult)
            Assert.Contains("line refused: " & appo_Lines(2), appo_H.DeviceOutput.ToString)
            Assert.Equal(3, appo_H.Progress.Max(Function(p) p(0)))
        End Using
    End Sub
End Class
