Option Strict On
Option Explicit On

Imports System.IO

Public Class MiffFile
    '''
    ''' MIFF File Structure
    '''

    Private Const MIFF_EOPRECORD_LENGTH As Short = 52
    ''' <summary>
    ''' Expected first Int16 of each page's 52-byte end-of-page record. Its top four bits,
    ''' &amp;H1000, are also the end code ConvertMiffPage2TiffPage stops on.
    ''' </summary>
    Private Const MIFF_EOPRECORD_MARKER As Short = &H1032 'LE alignment
    Private Const MIFF_DATE_LENGTH As Short = 10
    Private Const MIFF_TIME_LENGTH As Short = 5
    Private Const MIFF_HEADER_OFFSET As Short = 64 ' LE Alignment
    Private Const MIFF_IMAGEPOINTER_OFFSET As Long = 256
    Private Const MIFF_QUALITY_OFFSET As Long = 254
    Private Const MIFF_PAGECOUNT_OFFSET As Long = 250
    Private Const MIFF_PAGEINDEX_OFFSET As Long = 260
    ''' <summary>
    ''' Slots in the page index: 999 Int32 end pointers starting at byte 260.
    ''' </summary>
    Private Const MIFF_PAGEINDEX_LENGTH As Integer = 999

    ''' <summary>
    ''' State shared by all MiffFile calls: the open stream and reader, the header fields, and the
    ''' page table filled by PrepareMiffFile4Read and GetMiffPage.
    ''' </summary>
    Structure MiffFileRecord
        Dim FileName As String
        Dim fs As FileStream
        Dim r As BinaryReader
        Dim w As BinaryWriter
        Dim FileSize As Long
        Dim FileDate As String
        Dim FileTime As String
        Dim FileDay As Char
        Dim FilePageCount As Short
        Dim PageCount As Short
        Dim Page() As MiffPageRecord
        Dim FileQuality As Short
        Dim CurrentPage As Short
    End Structure

    Structure MiffPageRecord
        Dim EndPointer As Long
        Dim EOPRecordPointer As Long
        Dim RecordMarker As Short
        Dim PageSequence As Short
        Dim Quality As Short
        Dim DataStartPointer As Long
        Dim DataEndPointer As Long
        Dim ScanLineCount As Short
        Dim BadScanLineCount As Short
        Dim Data() As Short
    End Structure

    ''' <summary>
    ''' Opens the file for shared reading and reads header fields at fixed offsets. It then reads
    ''' Int32 page end pointers from byte 260 until a zero pointer or all 999 slots are read.
    ''' PageCount is that number of pointers, not the header's FilePageCount. Example: pointers p1,
    ''' p2, p3, 0 give i = 3, a table trimmed to three entries and PageCount 3.
    ''' </summary>
    Public Shared Function PrepareMiffFile4Read(ByVal fn As String) As MiffFileRecord

        Dim mr As New MiffFileRecord

        Try

            mr.FileName = fn
            mr.fs = New FileStream(mr.FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            mr.FileSize = mr.fs.Length
            mr.r = New BinaryReader(mr.fs)
            mr.Page = New MiffPageRecord(MIFF_PAGEINDEX_LENGTH - 1) {} ' PageCount array zero base - Initialize array

            ' read header
            mr.fs.Seek(MIFF_HEADER_OFFSET, SeekOrigin.Begin)
            ' Characters are decoded with BinaryReader's default UTF-8 encoding.
            mr.FileDate = New String(mr.r.ReadChars(MIFF_DATE_LENGTH))
            mr.FileTime = New String(mr.r.ReadChars(MIFF_TIME_LENGTH))
            mr.FileDay = mr.r.ReadChar
            mr.fs.Seek(MIFF_PAGECOUNT_OFFSET, SeekOrigin.Begin)
            mr.FilePageCount = mr.r.ReadInt16
            mr.fs.Seek(MIFF_QUALITY_OFFSET, SeekOrigin.Begin)
            mr.FileQuality = mr.r.ReadInt16

            ' read page end pointers
            Array.Clear(mr.Page, 0, MIFF_PAGEINDEX_LENGTH)
            Dim i As Integer
            mr.fs.Seek(MIFF_PAGEINDEX_OFFSET, SeekOrigin.Begin)
            For i = 0 To mr.Page.Length - 1
                mr.Page(i).EndPointer = mr.r.ReadInt32
                If (mr.Page(i).EndPointer = 0) Then Exit For
            Next

            ' With no pointers the table is dropped; otherwise it is trimmed to i entries, except
            ' when i is 998 or 999.
            If (i = mr.Page.Length) OrElse (mr.Page(i).EndPointer = 0) Then
                mr.PageCount = 0
                If (i = 0) Then
                    mr.Page = Nothing
                Else
                    If (i < mr.Page.Length - 1) Then
                        ReDim Preserve mr.Page(i - 1) ' trim to actual size
                    End If
                    mr.PageCount = CShort(i)
                End If
            End If

            mr.CurrentPage = 0

            statusMessage("Miff file pages prepared = " & Str(mr.PageCount))

        Catch e As Exception
            ' Close the file and let the user know what went wrong.
            If mr.fs IsNot Nothing Then mr.fs.Close()
            ' The stream opened here is closed before the wrapped exception propagates, since the
            ' caller never receives mr.
            Throw New Exception("Preparing Miff for read error - " & mr.FileName & " Error: " & e.Message)
        Finally
            PrepareMiffFile4Read = mr
        End Try
    End Function

    ''' <summary>
    ''' Reads and checks the page's end-of-page record, then loads its data through GetMiffPageData.
    ''' The record lies in the last 52 bytes before EndPointer. Its marker must be &amp;H1032 and
    ''' its fourth field must repeat EndPointer. Returns page on success and 0 on any failed check.
    ''' Example: EndPointer 1000 puts the record at 948, with DataStartPointer read at 954.
    ''' </summary>
    Public Shared Function GetMiffPage(ByRef mr As MiffFileRecord, page As Integer) As Integer

        If (page <= 0) Or (page > mr.PageCount) Then Return Nothing
        Dim pageindex As Short = CShort(page - 1)
        ' Cleared first so GetMiffPageData refuses this page unless every check below passes.
        mr.Page(pageindex).RecordMarker = 0
        If mr.fs Is Nothing Or mr.r Is Nothing Then
            Return Nothing ' FileClosed
        End If

        Try
            If mr.Page(pageindex).EndPointer > mr.FileSize Then
                Return Nothing ' PageOutOfRange
            ElseIf mr.Page(pageindex).EndPointer > MIFF_EOPRECORD_LENGTH Then
                mr.Page(pageindex).EOPRecordPointer = mr.Page(pageindex).EndPointer - MIFF_EOPRECORD_LENGTH
            Else
                Return Nothing ' PageBufferLengthError
            End If

            mr.fs.Seek(mr.Page(pageindex).EOPRecordPointer, SeekOrigin.Begin)

            Dim RecordMarker As Short = mr.r.ReadInt16

            If RecordMarker <> MIFF_EOPRECORD_MARKER Then
                Return Nothing
            Else
                mr.Page(pageindex).PageSequence = mr.r.ReadInt16
                mr.Page(pageindex).Quality = mr.r.ReadInt16
                mr.Page(pageindex).DataStartPointer = mr.r.ReadInt32

                If (mr.r.ReadInt32) <> mr.Page(pageindex).EndPointer Then
                    Return Nothing
                End If

                mr.Page(pageindex).DataEndPointer = mr.Page(pageindex).EOPRecordPointer

                If (mr.Page(pageindex).DataStartPointer < 0) Or (mr.Page(pageindex).EOPRecordPointer < 0) Then
                    Return Nothing
                ElseIf (mr.Page(pageindex).DataStartPointer + 6) > mr.Page(pageindex).DataEndPointer Then
                    Return Nothing
                Else
                    ' Both scan-line counts are read from the record itself, right after the
                    ' repeated end pointer.
                    mr.Page(pageindex).ScanLineCount = mr.r.ReadInt16

                    mr.Page(pageindex).BadScanLineCount = mr.r.ReadInt16
                End If
            End If

            mr.Page(pageindex).RecordMarker = RecordMarker
            GetMiffPageData(mr, page)
            Return page

        Catch e As Exception
            ' Let the user know what went wrong.
            Throw New Exception("Error getting miff page: " & page & " " & mr.FileName & e.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads a page's data words between DataStartPointer and DataEndPointer. It needs the marker
    ''' left by a successful GetMiffPage, and on any failure it clears Data and returns 0.
    ''' </summary>
    Public Shared Function GetMiffPageData(ByRef mr As MiffFileRecord, page As Integer) As Integer
        If (page <= 0) Or (page > mr.PageCount) Then Return Nothing
        Dim n As Integer, i As Integer
        Dim pageindex As Short = CShort(page - 1)
        If mr.fs Is Nothing Or mr.r Is Nothing Then
            Return Nothing  ' FileClosed
        End If
        If (mr.Page(pageindex).RecordMarker <> MIFF_EOPRECORD_MARKER) Then
            mr.Page(pageindex).Data = Nothing
            Return Nothing
        End If

        Try
            mr.Page(pageindex).Data = Nothing
            n = CInt(((mr.Page(pageindex).DataEndPointer - mr.Page(pageindex).DataStartPointer) / 2))
            mr.fs.Seek(mr.Page(pageindex).DataStartPointer, SeekOrigin.Begin)
            ' Data(n) holds n + 1 words, so the last word read starts at DataEndPointer, which is
            ' the &H1032 marker. Example: start 100 and end 948 give n = 424 and 425 words.
            ReDim mr.Page(pageindex).Data(n)
            For i = 0 To n
                mr.Page(pageindex).Data(i) = mr.r.ReadInt16
            Next
            Return page
        Catch e As Exception
            mr.Page(pageindex).Data = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Closes the reader and the stream. mr is a copy, but the objects are shared, so the caller's
    ''' record points to closed streams. Any error jumps to oops, and the Err object is returned.
    ''' </summary>
    Public Shared Function ClosefMiffFile(ByVal mr As MiffFileRecord) As Object
        On Error GoTo oops
        mr.r.Close()
        mr.fs.Close()
oops:
        Return Err
    End Function
End Class
