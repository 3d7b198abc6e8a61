Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions

Public Class Miff2Tiff

    ''' <summary>
    ''' Converts MIFF file mf into new TIFF file tf, keeping only the pages chosen by the block
    ''' string pages. It counts the selection first, then walks the MIFF pages in order, converting
    ''' just the page GetNextPage names next; it returns 0 or throws. Example: six pages and "2,4-5"
    ''' convert pages 2, 4 and 5.
    ''' </summary>
    Public Shared Function ConvertMiff2Tiff(ByVal mf As String, ByVal tf As String, ByVal pages As String, ByVal opt As Integer) As Integer
        Dim mr As MiffFile.MiffFileRecord = Nothing
        Dim tr As TiffFile.TiffFileRecord = Nothing
        Dim pagecount As Integer = 0
        ' The fields are cleared so the Finally block only closes streams that were actually
        ' opened; if PrepareMiffFile4Read throws, mr is never assigned.
        mr.r = Nothing
        mr.fs = Nothing
        tr.w = Nothing
        tr.fs = Nothing

        Try
            Dim nextpage As Short = 0
            Dim previouspage As Short = 0
            Dim tiffpage As Short = 1
            Dim page As Short = 0
            mr = MiffFile.PrepareMiffFile4Read(mf)

            If mr.PageCount = 0 Then
                Throw New ApplicationException("No pages to convert!... " & mf) ' OpenReadErr
            End If

            ' PageBlockPageCount takes pages ByRef, so a blank block is rewritten here to "1-N"
            ' before GetNextPage parses it. It returns 0 when a segment is empty, as in "1,,3".
            pagecount = PageBlockPageCount(mr.PageCount, pages)

            If (pagecount = 0) Then
                Throw New ApplicationException("Nothing to convert - invalid or out of range Page Block String: {" & pages & "} " &
                    "should only contain numeric digits, space, hyphen and comma characters ascending within range of " &
                    Str(mr.PageCount) & " - " & mf) ' Out of Range error

            Else
                tr = TiffFile.CreateTiffFile(tf)
                tr.PageCount = pagecount

                For page = 1 To mr.PageCount
                    ' previouspage only advances when a page is converted, so nextpage stays fixed
                    ' while page catches up to it; 0 means no selected page remains.
                    nextpage = GetNextPage(mr.PageCount, previouspage, pages)
                    If (nextpage = 0) Then
                        Exit For
                    End If

                    ' Every page up to the last selected one is read, whether it is selected or
                    ' not.
                    MiffFile.GetMiffPage(mr, page)
                    If (page = nextpage) Then
                        previouspage = nextpage
                        tiffpage = TiffFile.AppendTiffPageRecord(tr, tiffpage)
                        ConvertMiffPage2TiffPage(mr, tr, CShort(page - 1), tiffpage) ' TiffFileWriteError
                        tr.Page(tiffpage).Quality = mr.Page(page - 1).Quality
                        TiffFile.WriteTiffPage(tr, tiffpage)
                        statusMessage("Succesfully converted page: " & mf & " " & Str(mr.PageCount))
                    End If
                Next
                statusMessage("Succesfull convertion: " & mf & " " & Str(mr.PageCount))
                Return 0
            End If

        Catch ex As Exception        ' An error occurred.
            Throw ex
        Finally
            ' Close files
            If mr.r IsNot Nothing Then
                mr.r.Close()
            End If
            If tr.w IsNot Nothing Then
                tr.w.Close()
            End If
            ' Also close files
            If mr.fs IsNot Nothing Then
                mr.fs.Close()
            End If
            If tr.fs IsNot Nothing Then
                tr.fs.Close()
            End If

            mr = Nothing
            tr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decodes MIFF page words into the TIFF buffer. A header word's low 12 bits are a length and
    ''' its top 4 bits a code: &amp;H5000 emits &amp;H8000 and then copies ceil(length/2) words,
    ''' &amp;H1000 ends the page, and any other code skips length &gt;&gt; 1 words. Example:
    ''' &amp;H5006 emits &amp;H8000 plus three words.
    ''' </summary>
    Private Shared Sub ConvertMiffPage2TiffPage(ByRef mr As MiffFile.MiffFileRecord, ByRef tr As TiffFile.TiffFileRecord, ByVal mp As Short, ByVal tp As Short)
        Dim run As Integer, rh As Integer
        Dim rlen As Integer, rcode As Integer, r As Integer, tc As Integer, rc As Short, n As Integer
        Try
            n = mr.Page(mp).Data.Length
            ReDim tr.Page(tp).Data(n)
            r = 0
            rh = 0

            Do Until r >= n
                rc = mr.Page(mp).Data(r)
                rlen = rc And &HFFF
                rcode = rc And &HF000
                r += 1

                If rcode = &H5000 Then
                    tr.Page(tp).Data(tc) = &H8000S
                    rh += 1
                    tc += 1
                    For run = 0 To rlen - 1 Step 2
                        ' A record cut short by the end of the buffer ends decoding.
                        If r >= n Then Exit Do
                        tr.Page(tp).Data(tc) = mr.Page(mp).Data(r)
                        tc += 1
                        r += 1
                        If r >= n Then Exit Do
                    Next
                ElseIf rcode = &H1000 Then
                    Exit Do
                Else
                    r += (rlen >> 1)
                End If
            Loop

            ' The count of &H5000 records goes into two IFD entries. Entry 10 gets the buffer's
            ' byte size, taken from its allocated length rather than from tc.
            tr.Page(tp).IFD.Idx(2).ValueOffset = rh
            tr.Page(tp).IFD.Idx(9).ValueOffset = rh
            tr.Page(tp).IFD.Idx(10).ValueOffset = (tr.Page(tp).Data.Length) * 2

            statusMessage("Converted Miff Page to Tiff Page - " & Str(mp))
        Catch ex As Exception
            Throw New Exception("Error converting Miff page to Tiff page- " & mr.FileName & Str(mp) & " Error: " & ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first selected page after CurrentPage from ascending comma-separated blocks
    ''' (single pages or from-to ranges), or 0 when none remains. A blank segment would fail CShort,
    ''' so it relies on PageBlockPageCount running first. Example: CurrentPage 2 with "2,4-5": 3
    ''' lies outside block 2, and block 4-5 returns 4.
    ''' </summary>
    Public Shared Function GetNextPage(ByVal Pagecount As Integer, ByVal CurrentPage As Short, ByVal PageBlock As String) As Short
        Dim topage As Short = 0
        Dim frompage As Short = 0
        Dim a() As String
        Dim aar() As String

        CurrentPage += 1S
        If (CurrentPage > Pagecount) Then
            GoTo oops
        End If

        a = PageBlock.Split(","c)
        If (a.Length > 0) Then
            For Each ar In a
                aar = ar.Split("-"c)
                frompage = 0
                topage = 0
                Select Case aar.Length
                    Case 1
                        frompage = CShort(Trim(aar(0)))
                        topage = frompage

                    Case 2
                        frompage = CShort(Trim(aar(0)))
                        topage = CShort(Trim(aar(1)))

                End Select
                ' A block starting at or after the wanted page yields its start; a range that
                ' already contains the page yields the page itself.
                If CurrentPage <= frompage Then
                    Return frompage
                ElseIf (CurrentPage > frompage And CurrentPage <= topage) Then
                    Return CurrentPage
                End If
            Next
        End If
oops:
        Return Nothing

    End Function

    ''' <summary>
    ''' Validates the block string and counts its pages, clipped at Pagecount; blank input becomes
    ''' "1-N" ByRef. Blocks must be non-zero, ascending and from &lt;= to; other characters or a
    ''' second hyphen throw a wrapped exception. Example: Pagecount 10 and "2,5-12" give 1 + 6 = 7.
    ''' </summary>
    Public Shared Function PageBlockPageCount(ByVal Pagecount As Integer, ByRef PageBlock As String) As Integer
        Dim result As Integer = 0
        Dim from As Integer = 0
        Dim at As Integer = 0
        Dim pages As Integer = 0
        Dim to_ As Integer = 0
        Dim a() As String
        Dim aar() As String
        Dim ar As String
        Dim patern As String
        Try
            patern = "\A([-,\d\s])+\z" ' Only numbers[-,] are allowed in the PageBlock 

            If Trim(PageBlock) = "" Then
                PageBlock = "1" & "-" & Format(Pagecount, "d")
            End If

            If Not Regex.IsMatch(PageBlock, patern) Then Throw New ApplicationException

            a = PageBlock.Split(","c)
            If (a.Length > 0) Then
                For Each ar In a
                    ar = Trim(ar)

                    ' An empty segment or a bare hyphen returns 0 at once and drops pages already
                    ' counted, because result is only set after the loop.
                    If ((ar = "") Or (ar = "-")) Then GoTo oops

                    aar = ar.Split("-"c)
                    from = 0
                    to_ = 0
                    Select Case aar.Length
                        Case 1
                            from = CInt(Trim(aar(0)))
                            to_ = from

                        Case 2
                            from = CInt(Trim(aar(0)))
                            to_ = CInt(Trim(aar(1)))

                    End Select
                    ' at holds the previous block's end, so "3-5,5" is rejected as not ascending.
                    If (from = 0) Or (to_ = 0) Or (from > to_) Or (at >= from) Or (from > Pagecount) Then Throw New ApplicationException

                    at = to_
                    ' A range running past the last page is clipped and ends the scan, since any
                    ' later ascending block would start beyond Pagecount.
                    If from <= Pagecount And to_ > Pagecount Then
                        to_ = Pagecount
                        pages += to_ - from + 1

                        Exit For
                    End If

                    pages += to_ - from + 1
                Next
            End If
            result = pages

        Catch ex As Exception        ' An error occurred.
            Throw New Exception("Invalid or out of range Page Block String: {" & PageBlock & "} " &
                    "should only contain numeric digits, space, hyphen and comma characters ascending within range of " &
                    Str(Pagecount) & " -  Error: " & ex.Message)
        Finally
        End Try
oops:
        Return result

    End Function

End Class
