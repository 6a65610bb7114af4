Imports SyvoTro
Imports Xunit

Public Class HexFileTests

    Public Const TwoSegmentHex As String =
        ":020000040001F9" & vbCrLf &
        ":04000000DEADBEEFC4" & vbCrLf &
        ":0400100001020304E2" & vbCrLf &
        ":020000040003F7" & vbCrLf &
        ":020100001122CA" & vbCrLf &
        ":00000001FF"

    <Fact>
    Public Sub ExtendedLinearAddressSplitsDataIntoTwoBlocks()
        ' A trailing line break, CRLF or LF, adds no record.
        For Each Blob In {TwoSegmentHex, TwoSegmentHex & vbCrLf, TwoSegmentHex.Replace(vbCrLf, vbLf) & vbLf}
            Dim Hex As New cHexFile(Blob)

            Assert.False(Hex.FoundInvalidRecords)
            ' Each of the six lines, the end record included, becomes one record, and no variant
            ' adds a seventh from its trailing line break.
            Assert.Equal(6, Hex.Records.Count)
            Assert.Equal(2, Hex.MemoryBlocks.Count)
            Assert.Equal(&H10000, Hex.LowestAddress)
            Assert.Equal(&H30101, Hex.HighestAddress)
            ' 0x10000-0x10013 in the first block, 0x30100-0x30101 in the second.
            Assert.Equal(20 + 2, Hex.GetTotalBlockSize())
        Next
    End Sub

    <Fact>
    Public Sub BadChecksumLineIsDroppedAndFlagged()
        ' Only the last two characters of the third line change, E2 to E3, so that line's checksum
        ' no longer matches.
        Dim Hex As New cHexFile(TwoSegmentHex.Replace(":0400100001020304E2", ":0400100001020304E3"))

        Assert.True(Hex.FoundInvalidRecords)
        ' The bad line is dropped, which leaves five records; the first block then ends at 0x10003
        ' and holds only the four bytes from 0x10000.
        Assert.Equal(5, Hex.Records.Count)
        Assert.Equal(&H10003, Hex.MemoryBlocks.First.Value.HighestAddress)
        Assert.Equal(cHexFile.cRecord.eRecordState.Invalid_Checksum, New cHexFile.cRecord(":0400100001020304E3").RecordState)
    End Sub

End Class
