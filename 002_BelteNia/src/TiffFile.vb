''' <summary>
''' Builds a little-endian, multi-page TIFF file one page at a time, with all state kept in a
''' TiffFileRecord that the caller passes between the functions. CreateTiffFile opens the file and
''' writes the 8-byte header, which points to offset 24. AppendTiffPageRecord grows the Page array
''' and gives each new page a 17-entry IFD template. The caller then fills in each page's height,
''' byte count, quality and data, sets PageCount, and calls WriteTiffPage. WriteTiffPage appends a
''' resolution block, the IFD and the strip data at the end of the file. Pages must be written in
''' index order, because each page's offsets are computed from the current end of the stream.
''' </summary>
Public Class TiffFile

#Region " Variables "

    Public Const TIFF_HEADER_OFFSET As Integer = 1
    Public Const TIFF_HEADER_FIRSTIFDOFFSET As Integer = 5
    ''' <summary>
    ''' Serves as the index of the last IFD entry and, in WriteTiffPage, as the shift that puts
    ''' PageCount in the high 16 bits of the page-number entry; for example, PageCount 3 and page 1
    ''' give &amp;H30001.
    ''' </summary>
    Public Const TIFF_IFD_ENTRYCOUNT_OFFSET As Integer = 16
    Public Const TIFF_YRESOLUTION_NORMAL As Integer = 98
    Public Const TIFF_YRESOLUTION_FINE As Integer = 196

#End Region

#Region " Records "
    ''' <summary>
    ''' Per-file state passed ByRef between the functions: the open stream and writer, the page
    ''' array, and the header written at creation.
    ''' </summary>
    Public Structure TiffFileRecord
        Public FileName As String
        Public fs As System.IO.FileStream
        Public r As System.IO.BinaryReader
        Public w As System.IO.BinaryWriter
        Public FileSize As Long
        Public FileDate As String
        Public FileTime As String
        Public FileDay As Char
        Public FilePageCount As Integer
        Public PageCount As Integer
        Public Page() As TiffFile.TiffPageRecord
        Public FileQuality As Short
        Public CurrentPage As Short
        Public Header As TiffFile.TiffFileHeader
        Public Shared Function Initialise(ByVal ofs As Integer) As TiffFile.TiffFileRecord
            'sets the TiffFileRecord values
            Initialise = New TiffFile.TiffFileRecord
            ' &H4949 written by the little-endian BinaryWriter is the TIFF "II" byte-order mark,
            ' which matches every later write; 42 is the TIFF version number.
            Initialise.Header.ByteOrder = &H49 * &H100 + &H49
            Initialise.Header.Version = &H2A
            Initialise.Header.FirstIFDOffset = ofs
        End Function
    End Structure
    Public Structure ErrorRecord
        Public ErrorCode As Integer
        Public ErrorDescrption As String
    End Structure
    Public Structure TiffFileHeader
        Public ByteOrder As Short
        Public Version As Short
        Public FirstIFDOffset As Integer
    End Structure
    ''' <summary>
    ''' Holds one page's IFD plus the two resolution rationals (value and divisor) written in front
    ''' of it; NextIFDOffset links to the following page's IFD.
    ''' </summary>
    Public Structure TiffIFDRecord
        Public XResolution As Integer
        Public XDivisor As Integer
        Public YResolution As Integer
        Public YDivisor As Integer
        Public EntryCount As Short
        Public Idx() As TiffFile.TiffIFDEntry
        Public NextIFDOffset As Integer
        Public Shared Function Initialise() As TiffFile.TiffIFDRecord
            'sets the TiffIFDRecord values
            Initialise = New TiffFile.TiffIFDRecord
            ' Upper bound 16 gives 17 slots, matching EntryCount; WriteTiffPage writes exactly
            ' EntryCount entries, so both must change together, and tags stay in ascending order
            ' as TIFF requires.
            ReDim Initialise.Idx(16)
            Initialise.EntryCount = 17
            Initialise.XResolution = 204
            Initialise.XDivisor = 1
            Initialise.YDivisor = 1

            ' Field types are TIFF codes 3 SHORT, 4 LONG and 5 RATIONAL; a SHORT value stored in
            ' ValueOffset lands in the entry's first two bytes because the Integer is written low
            ' byte first.
            Initialise.Idx(0).Tag = 254
            Initialise.Idx(0).FieldType = 4
            Initialise.Idx(0).Length = 1
            Initialise.Idx(0).ValueOffset = 2

            Initialise.Idx(1).Tag = 256
            Initialise.Idx(1).FieldType = 4
            Initialise.Idx(1).Length = 1
            Initialise.Idx(1).ValueOffset = 1728

            Initialise.Idx(2).Tag = 257
            Initialise.Idx(2).FieldType = 4
            Initialise.Idx(2).Length = 1
            ' WriteTiffPage copies this value into entry 9 (rows per strip), so it must be filled
            ' in before the page is written.
            Initialise.Idx(2).ValueOffset = 0    'Height to be set later

            Initialise.Idx(3).Tag = 258
            Initialise.Idx(3).FieldType = 3
            Initialise.Idx(3).Length = 1
            Initialise.Idx(3).ValueOffset = 1

            Initialise.Idx(4).Tag = 259
            Initialise.Idx(4).FieldType = 3
            Initialise.Idx(4).Length = 1
            Initialise.Idx(4).ValueOffset = 3

            Initialise.Idx(5).Tag = 262
            Initialise.Idx(5).FieldType = 3
            Initialise.Idx(5).Length = 1
            Initialise.Idx(5).ValueOffset = 0

            Initialise.Idx(6).Tag = 266
            Initialise.Idx(6).FieldType = 3
            Initialise.Idx(6).Length = 1
            Initialise.Idx(6).ValueOffset = 2

            Initialise.Idx(7).Tag = 273
            Initialise.Idx(7).FieldType = 4
            Initialise.Idx(7).Length = 1
            Initialise.Idx(7).ValueOffset = 0 'Offset to be set later

            Initialise.Idx(8).Tag = 277
            Initialise.Idx(8).FieldType = 3
            Initialise.Idx(8).Length = 1
            Initialise.Idx(8).ValueOffset = 1

            Initialise.Idx(9).Tag = 278
            Initialise.Idx(9).FieldType = 4
            Initialise.Idx(9).Length = 1
            Initialise.Idx(9).ValueOffset = 0

            Initialise.Idx(10).Tag = 279
            Initialise.Idx(10).FieldType = 4
            Initialise.Idx(10).Length = 1
            ' Must equal 2 × Data.Length, because WriteTiffPage uses it to predict where the next
            ' page starts, while the bytes actually written are Data's Short elements.
            Initialise.Idx(10).ValueOffset = 0 'Data length to be calculated later

            ' Entries 11 and 12 point at the two rationals written at the start of the page's
            ' block; WriteTiffPage fills in both.
            Initialise.Idx(11).Tag = 282
            Initialise.Idx(11).FieldType = 5
            Initialise.Idx(11).Length = 1
            Initialise.Idx(11).ValueOffset = 0 'Resolution offset to be calculated later

            Initialise.Idx(12).Tag = 283
            Initialise.Idx(12).FieldType = 5
            Initialise.Idx(12).Length = 1
            Initialise.Idx(12).ValueOffset = 0 'Resolution offset to be calculated later

            Initialise.Idx(13).Tag = 292
            Initialise.Idx(13).FieldType = 4
            Initialise.Idx(13).Length = 1
            Initialise.Idx(13).ValueOffset = 4

            Initialise.Idx(14).Tag = 296
            Initialise.Idx(14).FieldType = 3
            Initialise.Idx(14).Length = 1
            Initialise.Idx(14).ValueOffset = 2

            ' Length 2 means two SHORTs, page index then PageCount, which WriteTiffPage packs into
            ' one Integer.
            Initialise.Idx(15).Tag = 297
            Initialise.Idx(15).FieldType = 3
            Initialise.Idx(15).Length = 2
            Initialise.Idx(15).ValueOffset = 0 'Page data to be calculated later

            ' The constant 16 addresses the last of the 17 entries; this entry keeps the value 0
            ' in the shown code.
            Initialise.Idx(TiffFile.TIFF_IFD_ENTRYCOUNT_OFFSET).Tag = 327
            Initialise.Idx(TiffFile.TIFF_IFD_ENTRYCOUNT_OFFSET).FieldType = 3
            Initialise.Idx(TiffFile.TIFF_IFD_ENTRYCOUNT_OFFSET).Length = 1
            Initialise.Idx(TiffFile.TIFF_IFD_ENTRYCOUNT_OFFSET).ValueOffset = 0 'Year stamp only for Gallevo

        End Function
    End Structure
    Public Structure TiffIFDEntry
        Public Tag As Short
        Public FieldType As Short
        Public Length As Integer
        Public ValueOffset As Integer
    End Structure
    ''' <summary>
    ''' Data goes out as Shorts, each low byte first, so the strip bytes must be paired in that
    ''' order; Quality selects the Y resolution.
    ''' </summary>
    Public Structure TiffPageRecord
        Public Quality As Short
        Public IFD As TiffFile.TiffIFDRecord
        Public Data() As Short
    End Structure
#End Region

#Region " Tiff Functions "
    '***************************************************************
    '*  Tiff Functions                                             *
    '*                                                             *
    '* - CreateTiffFile                                            *
    '* - AppendTiffPageRecord                                      *
    '* - WriteTiffPage                                             *
    '*                                                             *
    '***************************************************************

    Public Shared Function CreateTiffFile(ByVal fn As String) As TiffFile.TiffFileRecord
        'Create tiff file
        Dim tr As New TiffFile.TiffFileRecord()
        Try
            ' Offset 24 leaves room for the 8-byte header and the first page's 16-byte resolution
            ' block, which is where WriteTiffPage places the first IFD.
            tr = TiffFile.TiffFileRecord.Initialise(24)
            'Initialise values and create file

            With tr
                .FileName = fn
                ' FileMode.Create truncates any existing file, and FileShare.None keeps the stream
                ' exclusive while the record holds it open.
                .fs = New System.IO.FileStream(.FileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                ' Read straight after creation, so it is 0 and is not updated by later writes.
                .FileSize = .fs.Length
                .w = New System.IO.BinaryWriter(.fs)
                .w.Seek(0, System.IO.SeekOrigin.Begin)
                ' The header fills bytes 0–7: a 2-byte order mark, a 2-byte version and a 4-byte
                ' first-IFD offset.
                .w.Write(.Header.ByteOrder)
                .w.Write(.Header.Version)
                .w.Write(.Header.FirstIFDOffset)
            End With
            statusMessage("Create tiff file completed. Pages = " & Str(tr.PageCount))

        Catch err As Exception
            ' Only the caught exception's message is carried into the new one, prefixed with the
            ' file name.
            Throw New Exception("Create Tiff File Error - " & tr.FileName & " Error: " & err.Message)
        Finally
            CreateTiffFile = tr
        End Try
    End Function
    ''' <summary>
    ''' Returns the zero-based index of the new slot, which the caller then uses with WriteTiffPage.
    ''' </summary>
    Public Shared Function AppendTiffPageRecord(ByRef tr As TiffFile.TiffFileRecord, ByVal page As Integer) As Short
        'Appends a new page record (increases array size)
        Dim i As Integer
        Try
            i = page - 1 'Page No. is zero indexed
            ' page is used only when the array is empty; otherwise the slot goes at the end. For
            ' example, page 1 first gives i=0 and the next call gives 1, while page 3 first gives
            ' i=2 and leaves slots 0 and 1 without a template.
            If Not tr.Page Is Nothing Then i = tr.Page.Length
            ' Redimensioning to upper bound i makes i+1 elements and keeps the earlier pages.
            ReDim Preserve tr.Page(i)
            tr.Page(i).IFD = TiffFile.TiffIFDRecord.Initialise()

            statusMessage("Tiff Page Record Appended = " & Str(i))

        Catch err As Exception
            i = -1
            Throw New Exception("Append Tiff File Record Error - " & tr.FileName & " Error: " & err.Message)
        Finally
            AppendTiffPageRecord = CShort(i)
        End Try
    End Function
    ''' <summary>
    ''' page is a zero-based index. Before the call, PageCount, Quality, Data, entry 2 (height) and
    ''' entry 10 (byte count) must be set, because the block is placed at the current end of the
    ''' file.
    ''' </summary>
    Public Shared Function WriteTiffPage(ByRef tr As TiffFile.TiffFileRecord, ByVal page As Integer) As Integer
        'Appends data for new page to previous pages. Writes tiff header back to start of file.
        '(Allows data to be added to tiff file without need to re_write it)
        Try
            Dim ret As Integer
            Dim wp As Long, ln As Integer
            ' Counts the bytes from the start of the block to the strip data: 16 for the two
            ' rationals, 2 for the count, 12 per entry and 4 for the link, so 17 entries give 22 +
            ' 204 = 226.
            ln = 22 + (tr.Page(page).IFD.EntryCount * 12)
            ' wp is the end of the file, where this page's block starts; for the first page it is
            ' 8, so the IFD count lands at 8 + 16 = 24, as the header says.
            wp = tr.w.Seek(0, System.IO.SeekOrigin.End)
            'Update cell Tiff IFD linking info for appended page

            'Set resolution
            If tr.Page(page).Quality = 0 Then
                ' Quality 0 gives 98 and any other value gives 196, each over YDivisor 1.
                tr.Page(page).IFD.YResolution = TIFF_YRESOLUTION_NORMAL
            Else
                tr.Page(page).IFD.YResolution = TIFF_YRESOLUTION_FINE
            End If

            'Rows per strip = image length
            tr.Page(page).IFD.Idx(9).ValueOffset = tr.Page(page).IFD.Idx(2).ValueOffset

            'Calculate year/page count/page entry (GALLEVO FIXED)
            tr.Page(page).IFD.Idx(15).ValueOffset = (tr.PageCount << TIFF_IFD_ENTRYCOUNT_OFFSET) + page

            'Write IFD Links
            tr.Page(page).IFD.Idx(11).ValueOffset = CInt(wp) 'Resolution link
            ' The X rational sits at wp and the Y rational 8 bytes after it, matching the write
            ' order below.
            tr.Page(page).IFD.Idx(12).ValueOffset = CInt(wp) + 8 'Resolution link
            ' For the first page, wp 8 + 226 puts the strip data at 234.
            tr.Page(page).IFD.Idx(7).ValueOffset = CInt(wp) + ln 'Strip link

            'Point To next IFD
            If (page + 1) = tr.PageCount Then
                ' A zero link ends the IFD chain at the last page, which only works if PageCount
                ' was set before writing.
                tr.Page(page).IFD.NextIFDOffset = &H0
            Else
                ' The next block starts right after this page's data, and its IFD starts 16 bytes
                ' further on; a strip at 234 with 1000 bytes links to 1250.
                tr.Page(page).IFD.NextIFDOffset = 16 + tr.Page(page).IFD.Idx(7).ValueOffset + tr.Page(page).IFD.Idx(10).ValueOffset
            End If

            'Append page information
            With tr
                ' The write order follows the layout counted in ln (rationals, count, entries,
                ' link, then data); reordering these writes breaks every offset set above.
                .w.Write(.Page(page).IFD.XResolution)
                .w.Write(.Page(page).IFD.XDivisor)
                .w.Write(.Page(page).IFD.YResolution)
                .w.Write(.Page(page).IFD.YDivisor)
                .w.Write(.Page(page).IFD.EntryCount)
                For ret = 0 To tr.Page(page).IFD.EntryCount - 1
                    .w.Write(.Page(page).IFD.Idx(ret).Tag)
                    .w.Write(.Page(page).IFD.Idx(ret).FieldType)
                    .w.Write(.Page(page).IFD.Idx(ret).Length)
                    .w.Write(.Page(page).IFD.Idx(ret).ValueOffset)
                Next
                .w.Write(.Page(page).IFD.NextIFDOffset)

                ' A page whose Data array is Nothing fails here and is reported through the Catch
                ' block.
                For ret = 0 To (.Page(page).Data.Length) - 1
                    .w.Write(.Page(page).Data(ret))
                Next
            End With

        Catch err As Exception
            Throw New Exception("Write Tiff Page - " & tr.FileName & " Error: " & err.Message)
        End Try
    End Function
#End Region

End Class
