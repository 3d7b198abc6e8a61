''' <summary>
''' Tests for Miff2Tiff and MiffFile that run against sample.miff, a four-page file whose page
''' lengths and qualities are listed below. PatchedSample makes altered copies of it so that the
''' error paths can be tested. Convert runs a conversion, checks that the output is a little-endian
''' TIFF, and then follows the IFD chain. The Fact tests then check the standard TIFF tags in each
''' IFD: ImageLength 257, PageNumber 297 and YResolution 283. They also check errors, the page index
''' and page reads, closing the file, and Status events.
''' </summary>
Public Class Miff2TiffTests
    ' Line count and quality (0 normal, 1 fine) of each page of sample.miff
    Private Shared ReadOnly SampleLines As Integer() = {256, 128, 240, 112}
    Private Shared ReadOnly SampleQuality As Integer() = {1, 0, 1, 0}

    ' sample.miff copied to a new file, with Int32 values written at the given offsets
    Private Shared Function PatchedSample(ParamArray patches As Integer()) As String
        Dim bytes = File.ReadAllBytes("sample.miff")
        ' Patches come in pairs, an offset followed by the value to write there, so the argument
        ' count must be even.
        For i = 0 To patches.Length - 1 Step 2
            BitConverter.GetBytes(patches(i + 1)).CopyTo(bytes, patches(i))
        Next
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllBytes(path, bytes)
        Return path
    End Function

    ' Converts sample.miff and reads back each IFD as tag -> (value field, or the numerator a RATIONAL points at)
    Private Shared Function Convert(pageBlock As String) As List(Of Dictionary(Of Integer, Integer))
        Dim tiff = IO.Path.GetTempFileName()
        Assert.Equal(0, Miff2Tiff.ConvertMiff2Tiff("sample.miff", tiff, pageBlock, 0))
        Dim bytes = File.ReadAllBytes(tiff)
        Assert.Equal("II", Text.Encoding.ASCII.GetString(bytes, 0, 2))
        Assert.Equal(42, BitConverter.ToInt16(bytes, 2))
        Dim ifds As New List(Of Dictionary(Of Integer, Integer))
        Dim offset = BitConverter.ToInt32(bytes, 4)
        Do While offset <> 0
            Dim count = BitConverter.ToInt16(bytes, offset)
            Dim tags As New Dictionary(Of Integer, Integer)
            For i = 0 To count - 1
                Dim entry = offset + 2 + i * 12
                Dim value = BitConverter.ToInt32(bytes, entry + 8)
                ' Type 5 is a TIFF RATIONAL, so the value field is an offset, and the numerator is
                ' the Int32 stored at that offset.
                If BitConverter.ToInt16(bytes, entry + 2) = 5 Then value = BitConverter.ToInt32(bytes, value)
                tags(BitConverter.ToInt16(bytes, entry)) = value
            Next
            ' Needs a StripByteCounts of at least 1, with StripOffsets plus the count no greater
            ' than the file length, so the strip lies inside the file.
            Assert.InRange(tags(273) + tags(279), tags(273) + 1, bytes.Length)
            ifds.Add(tags)
            ' The next IFD offset follows the count of 12-byte entries, and an offset of 0 ends
            ' the loop.
            offset = BitConverter.ToInt32(bytes, offset + 2 + count * 12)
        Loop
        Return ifds
    End Function

    <Fact>
    Public Sub WholeFileGivesOneIfdPerPage()
        Dim ifds = Convert("")
        Assert.Equal(4, ifds.Count)
        For i = 0 To 3
            Assert.Equal(SampleLines(i), ifds(i)(257))
            ' PageNumber holds two SHORTs, the page index and then the total. Read as one
            ' little-endian Int32, the second page gives 4 * 65536 + 1 = 262145.
            Assert.Equal((4 << 16) + i, ifds(i)(297))
            Assert.Equal(If(SampleQuality(i) = 0, 98, 196), ifds(i)(283))
        Next
    End Sub

    <Fact>
    Public Sub PageBlockPicksPages()
        Assert.Equal({128, 112}, Convert("2,4").Select(Function(ifd) ifd(257)))
        ' The range 2-9 reaches past the last page but still converts pages 2 through 4.
        Assert.Equal({128, 240, 112}, Convert("2-9").Select(Function(ifd) ifd(257)))
    End Sub

    <Fact>
    Public Sub MistakesThrowWithTheCodesMessage()
        For Each block In {"3-1", "abc"}
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() Miff2Tiff.ConvertMiff2Tiff("sample.miff", IO.Path.GetTempFileName(), block, 0))
            Assert.StartsWith("Invalid or out of range Page Block String: {" & block & "}", ex.Message)
        Next
        ' Offset 260 is where the page index starts, so a zero there leaves no pages to convert.
        Dim empty = Assert.ThrowsAny(Of Exception)(Function() Miff2Tiff.ConvertMiff2Tiff(PatchedSample(260, 0), IO.Path.GetTempFileName(), "", 0))
        Assert.StartsWith("No pages to convert!", empty.Message)
    End Sub

    <Fact>
    Public Sub ReadsHeaderAndPages()
        Dim endOfPage2 = BitConverter.ToInt32(File.ReadAllBytes("sample.miff"), 264)
        ' Writes a zero 52 bytes before the offset stored at byte 264. After that, page 1 still
        ' loads, while page 2 returns 0 and its Data stays Nothing.
        Dim mr = MiffFile.PrepareMiffFile4Read(PatchedSample(endOfPage2 - 52, 0))
        Try
            Assert.Equal(4S, mr.PageCount)
            Assert.Equal("2026-12-16", mr.FileDate)
            Assert.Equal(1, MiffFile.GetMiffPage(mr, 1))
            Assert.NotNull(mr.Page(0).Data)
            Assert.Equal(0, MiffFile.GetMiffPage(mr, 2))
            Assert.Null(mr.Page(1).Data)
        Finally
            MiffFile.ClosefMiffFile(mr)
        End Try

        ' A page index with no zero entry holds all 999 pages
        Dim full = IO.Path.GetTempFileName()
        File.WriteAllBytes(full, Enumerable.Repeat(CByte(1), 260 + 999 * 4).ToArray())
        Dim fullRecord = MiffFile.PrepareMiffFile4Read(full)
        MiffFile.ClosefMiffFile(fullRecord)
        ' PageCount can still be read from the record after the file is closed.
        Assert.Equal(999S, fullRecord.PageCount)

        ' A file too short for its header throws and leaves the file closed
        Dim short_ = IO.Path.GetTempFileName()
        File.WriteAllBytes(short_, New Byte(99) {})
        Assert.ThrowsAny(Of Exception)(Function() MiffFile.PrepareMiffFile4Read(short_))
        ' Opening with FileShare.None works only if no handle is still open, which shows that the
        ' failed read closed the file.
        Using New FileStream(short_, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub ConversionRaisesStatus()
        Dim messages As New List(Of String)
        Dim handler As [global].StatusEventHandler = Sub(message) messages.Add(message)
        AddHandler [global].Status, handler
        Try
            Convert("1")
        Finally
            RemoveHandler [global].Status, handler
        End Try
        Assert.Contains(messages, Function(m) m.StartsWith("Succesfull convertion: sample.miff"))
    End Sub
End Class
