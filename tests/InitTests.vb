Imports System.IO
Imports Xunit

Public Class InitTests
    <Fact>
    Public Sub InitReadsTheSampleConfiguration()
        ' Init succeeds even though no device process is running.
        Using appo_H As New Harness(Nothing)
            Assert.Equal(UPDFRW.enInit.Success, appo_H.Upd.Init())
        End Using
    End Sub

    <Fact>
    Public Sub InitReportsEachWrongSetting()
        Using appo_H As New Harness(Nothing)
            appo_H.Upd.FileXMLConf = Path.Combine(appo_H.Work, "missing.xml")
            Assert.Equal(UPDFRW.enInit.ErrorFileXMLNotExist, appo_H.Upd.Init())

            appo_H.Upd.FileXMLConf = Path.Combine(appo_H.Work, "other.xml")
            File.WriteAllText(appo_H.Upd.FileXMLConf, "<settings><value>1</value></settings>")
            ' A well-formed XML file with a different root element is rejected when it is read,
            ' and the rejection is logged, unlike a missing file.
            Assert.Equal(UPDFRW.enInit.ErrorDuringReadFIleXML, appo_H.Upd.Init())
            Assert.Contains("is not a device configuration", appo_H.Log)
        End Using
        Using appo_H As New Harness(Nothing)
            appo_H.Upd.IPAddress = ""
            Assert.Equal(UPDFRW.enInit.ErrorWrongIPAddress, appo_H.Upd.Init())
        End Using
        Using appo_H As New Harness(Nothing)
            appo_H.Upd.MediaType = UPDFRW.enMediaType.MediaCOM
            ' Harness leaves CommPort at 0, which MediaCOM does not accept.
            Assert.Equal(UPDFRW.enInit.ComPortError, appo_H.Upd.Init())
        End Using
        Using appo_H As New Harness(Nothing)
            appo_H.Upd.PathLogging = Path.Combine(appo_H.Work, "missing")
            Assert.Equal(UPDFRW.enInit.ErrorPathLogging, appo_H.Upd.Init())
            ' The log folder is checked only while Logging is on: the same missing path passes
            ' once Logging is off.
            appo_H.Upd.Logging = False
            Assert.Equal(UPDFRW.enInit.Success, appo_H.Upd.Init())
        End Using
        Using appo_H As New Harness(Nothing)
            appo_H.Upd.PathCommonApplicationData = Path.Combine(appo_H.Work, "missing")
            Assert.Equal(UPDFRW.enInit.ErrorPathWorking, appo_H.Upd.Init())
        End Using
    End Sub

    <Fact>
    Public Sub HexFileIsReadIntoContiguousBlocksAtExtendedAddresses()
        Using appo_H As New Harness(Nothing)
            Dim appo_Path As String = Path.Combine(appo_H.Work, "rules.hex")
            ' The records are out of order: data at &H10 comes before data at 0, a type 4 record
            ' sets the upper address to &H0002, a type 2 segment &H3000 times 16 gives &H30000,
            ' then come a type 5 start address, the end record and one data record after it.
            Dim appo_Lines() As String = {
                Harness.Record(0, &H10, Harness.Bytes(16, 1)), Harness.Record(0, 0, Harness.Bytes(16, 2)),
                Harness.Record(4, 0, {0, 2}), Harness.Record(0, &H40, Harness.Bytes(8, 3)),
                Harness.Record(2, 0, {&H30, 0}), Harness.Record(0, &H100, Harness.Bytes(4, 4)), Harness.Record(5, 0, {0, 0, 1, 0}),
                Harness.Record(1, 0, {}), Harness.Record(0, &H800, Harness.Bytes(4, 5))}
            File.WriteAllLines(appo_Path, appo_Lines)
            Dim appo_FRW As New structFRW, appo_Blocks() As structImageHEX = Nothing, appo_Rows As Integer, appo_Msg As String = ""
            Assert.True(MakeImageMultiFile(appo_Path, appo_FRW, appo_Blocks, appo_Rows, appo_Msg), appo_Msg)
            ' There are three blocks: one at 0 with the first two records joined in address order,
            ' one at &H20040 and one at &H30100; the start address and the record after the end
            ' produce no block.
            Assert.Equal({0UI, &H20040UI, &H30100UI}, appo_Blocks.Select(Function(b) b.minADD))
            Assert.Equal(Harness.Bytes(16, 2).Concat(Harness.Bytes(16, 1)), appo_Blocks(0).bData)
            Assert.Equal(Harness.Bytes(8, 3), appo_Blocks(1).bData)
            Assert.Equal(Harness.Bytes(4, 4), appo_Blocks(2).bData)

            ' Changing the last checksum digit of the third line makes parsing fail, and the error
            ' counts lines from 1.
            appo_Lines(2) = appo_Lines(2).Substring(0, appo_Lines(2).Length - 1) & "0"
            File.WriteAllLines(appo_Path, appo_Lines)
            Assert.False(MakeImageMultiFile(appo_Path, appo_FRW, appo_Blocks, appo_Rows, appo_Msg))
            Assert.Contains("line 3: checksum wrong", appo_Msg)
            ' A file whose only record has type 6 fails on its first line.
            File.WriteAllLines(appo_Path, {Harness.Record(6, 0, {})})
            Assert.False(MakeImageMultiFile(appo_Path, appo_FRW, appo_Blocks, appo_Rows, appo_Msg))
            Assert.Contains("line 1: record type not valid", appo_Msg)
        End Using
    End Sub
End Class
