Imports System.Globalization
Imports System.IO
Imports System.Text

Friend NotInheritable Class SchedulePdf
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps en and em dashes to hyphens and the curly apostrophe to a straight one. It then turns
    ''' every character outside printable ASCII (space through tilde) into "?", tabs included, so
    ''' each character is one ASCII byte and the /Length values counted with Encoding.ASCII match
    ''' the bytes written.
    ''' </summary>
    Private Shared Function Clean(value As String) As String
        Dim s = value.Replace("–"c, "-"c).Replace("—"c, "-"c).Replace("’"c, "'"c)
        Return New String(s.Select(Function(ch) If(ch >= " "c AndAlso ch <= "~"c, ch, "?"c)).ToArray())
    End Function

    ''' <summary>
    ''' Backslashes are escaped first so the ones added before "(" and ")" are not doubled, and the
    ''' result can sit inside a PDF literal string without closing it early.
    ''' </summary>
    Private Shared Function Literal(value As String) As String
        Return Clean(value).Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
    End Function

    Private Shared Sub WriteAscii(output As Stream, value As String)
        Dim bytes = Encoding.ASCII.GetBytes(value)
        output.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Builds a one-page landscape PDF (792 by 612 points) that draws the JPEG stretched over the
    ''' whole page, whatever its aspect ratio. The image is declared as 8-bit DeviceRGB with
    ''' DCTDecode, so its bytes are embedded unchanged and width and height must describe them.
    ''' </summary>
    Friend Shared Function WrapRosterImage(jpeg As Byte(), width As Integer, height As Integer) As Byte()
        Using stream As New MemoryStream()
            WriteAscii(stream, "%PDF-1.4" & vbLf)
            ' Slot 0 stands for the free object 0, and entry N holds the byte offset of object N
            ' for the xref table.
            Dim offsets As New List(Of Long) From {0L}
            Dim add As Action(Of String) = Sub(content)
                                               offsets.Add(stream.Position)
                                               WriteAscii(stream, (offsets.Count - 1).ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf & content & vbLf & "endobj" & vbLf)
                                           End Sub
            add("<< /Type /Catalog /Pages 2 0 R >>")
            add("<< /Type /Pages /Count 1 /Kids [3 0 R] >>")
            add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 792 612] /Resources << /XObject << /Roster 4 0 R >> >> /Contents 5 0 R >>")
            ' Object 4 is written by hand, not through add, because its stream body is binary and
            ' cannot go through the ASCII writer.
            offsets.Add(stream.Position)
            WriteAscii(stream, "4 0 obj" & vbLf & $"<< /Type /XObject /Subtype /Image /Width {width} /Height {height} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length {jpeg.Length} >>" & vbLf & "stream" & vbLf)
            stream.Write(jpeg, 0, jpeg.Length)
            WriteAscii(stream, vbLf & "endstream" & vbLf & "endobj" & vbLf)
            Dim drawing = "q 792 0 0 612 0 0 cm /Roster Do Q" & vbLf
            add("<< /Length " & Encoding.ASCII.GetByteCount(drawing).ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf & drawing & "endstream")
            Dim xref = stream.Position
            ' Each xref entry is a 10-digit offset, a 5-digit generation, a keyword, a space and
            ' LF, which makes the 20 bytes the PDF format requires; startxref then points at this
            ' table.
            WriteAscii(stream, "xref" & vbLf & "0 " & offsets.Count.ToString(CultureInfo.InvariantCulture) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset In offsets.Skip(1)
                WriteAscii(stream, offset.ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
            Next
            WriteAscii(stream, "trailer" & vbLf & "<< /Size " & offsets.Count.ToString(CultureInfo.InvariantCulture) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf)
            Return stream.ToArray()
        End Using
    End Function

    Friend Shared Function Create(snapshot As String) As Byte()
        Dim lines As New List(Of String)
        For Each raw In snapshot.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
            Dim l = Clean(raw)
            ' Wraps at 82 characters, breaking at the last space at index 81 or earlier, or
            ' cutting hard at 82 when there is none. For example, a 100-character line whose last
            ' early space is at 70 gives 70 characters, then the remaining 29 once the space is
            ' trimmed.
            Do While l.Length > 82
                Dim b = l.LastIndexOf(" "c, 81)
                If b <= 0 Then b = 82
                lines.Add(l.Substring(0, b))
                l = l.Substring(b).TrimStart()
            Loop
            lines.Add(l)
        Next

        ' Forty lines per page. An empty snapshot still splits into one empty line, so it yields
        ' one page, and 81 lines give 3 pages.
        Dim pageCount = Math.Max(1, CInt(Math.Ceiling(lines.Count / 40.0)))
        ' Numbering is fixed: 1 catalog, 2 page tree, 3 Courier font, then page i at 4+2i with its
        ' content at 5+2i, so three pages use 4/5, 6/7 and 8/9. The Kids and /Contents references
        ' depend on this append order.
        Dim objects As New List(Of String) From {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Count " & pageCount.ToString(CultureInfo.InvariantCulture) & " /Kids [" & String.Join(" ", Enumerable.Range(0, pageCount).Select(Function(i) (4 + i * 2).ToString(CultureInfo.InvariantCulture) & " 0 R")) & "] >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Courier >>"
        }
        For page = 0 To pageCount - 1
            Dim content As New System.Text.StringBuilder()
            content.AppendLine("0.23 0.13 0.31 rg 36 731 540 30 re f")
            content.AppendLine("BT /F1 13 Tf 1 1 1 rg 46 742 Td (TALRENO WORKFORCE | PERSONAL SCHEDULE) Tj ET")
            ' With 16-point leading, 40 lines start at y 710 and the last sits at y 86, above the
            ' footer at y 34.
            content.AppendLine("BT /F1 10 Tf 0.12 0.12 0.12 rg 45 710 Td 16 TL")
            For Each line In lines.Skip(page * 40).Take(40)
                content.Append("(").Append(Literal(line)).AppendLine(") Tj T*")
            Next
            content.AppendLine("ET")
            content.AppendLine("BT /F1 9 Tf 0.3 0.3 0.3 rg 45 34 Td (Page " & (page + 1).ToString(CultureInfo.InvariantCulture) & " of " & pageCount.ToString(CultureInfo.InvariantCulture) & ") Tj ET")
            Dim stream = content.ToString()
            objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + page * 2).ToString(CultureInfo.InvariantCulture) & " 0 R >>")
            objects.Add("<< /Length " & Encoding.ASCII.GetByteCount(stream).ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf & stream & "endstream")
        Next

        Using stream As New MemoryStream()
            WriteAscii(stream, "%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Long) From {0L}
            For index = 0 To objects.Count - 1
                offsets.Add(stream.Position)
                WriteAscii(stream, (index + 1).ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf & objects(index) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = stream.Position
            WriteAscii(stream, "xref" & vbLf & "0 " & offsets.Count.ToString(CultureInfo.InvariantCulture) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset In offsets.Skip(1)
                WriteAscii(stream, offset.ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
            Next
            WriteAscii(stream, "trailer" & vbLf & "<< /Size " & offsets.Count.ToString(CultureInfo.InvariantCulture) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf)
            Return stream.ToArray()
        End Using
    End Function
End Class
