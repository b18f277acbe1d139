Imports Xunit

'MediaCOM: socat carries the port COM9 of the current folder to the stand-in device (a pty: no parity bit)
Public Class SerialTests
    <Fact>
    Public Sub HexUpgradeOverTheSerialPortAndTheEvo2Reset()
        Dim appo_Block As New KeyValuePair(Of Integer, Byte())(0, Harness.Bytes(200, 6))
        Using appo_H As New Harness
            ' COM9 is the socat link; the log line shows parity None, since a pty has no parity
            ' bit, along with the chosen baud rate and two stop bits.
            appo_H.SerialPort(9)
            appo_H.Upd.BaudRate = UPDFRW.enBaudRate.Baud_19200
            appo_H.Upd.StopBit = 2
            appo_H.Run(Function(u) u.RunAction(1, "1.0.0", appo_H.WriteHex(appo_Block), 100, 1, 7))
            HexUpgradeTests.AssertSuccess(appo_H, 7, 7)
            Assert.Equal(Harness.Erased(224, appo_Block), IO.File.ReadAllBytes(appo_H.ImagePath))
            Assert.Contains("OPEN COM9 19200 None Two", appo_H.Log)
        End Using
        Using appo_H As New Harness("--usb")
            appo_H.SerialPort(9)
            ' Device type 4 resets the device and then waits for the serial port to be released
            ' and found again on COM9, which the socat restart loop in SerialPort recreates.
            appo_H.Run(Function(u) u.RunAction(4, "1.0.0", appo_H.WriteHex(appo_Block), 100, 1, 7))
            HexUpgradeTests.AssertSuccess(appo_H, 7, 7)
            Assert.Contains("Resetting device", appo_H.Traces)
            Assert.Contains("Stop attesa rilascio seriale", appo_H.Log)
            Assert.Contains("Seriale trovata su COM:9", appo_H.Log)
            Assert.Equal(Harness.Erased(224, appo_Block), IO.File.ReadAllBytes(appo_H.ImagePath))
        End Using
    End Sub
End Class
