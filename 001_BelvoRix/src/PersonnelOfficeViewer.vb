Imports ClosedXML.Excel
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Builds read-only preview controls for office packages held as byte arrays: spreadsheets become
''' one grid per worksheet, and Word or slide packages become one plain-text tab per part. Both
''' public builders call CheckPackage first, so a package with too many entries or too large an
''' expanded size throws before any content is loaded. ReadParagraphs turns one XML part into text
''' for TextDocument. Each builder returns a white panel with an explanatory note docked above a tab
''' control, and the stream and archive are disposed before that panel is returned.
''' </summary>
Friend NotInheritable Class PersonnelOfficeViewer
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads only the archive directory and sums each entry's declared uncompressed length. It
    ''' throws when there are more than 5000 entries or the total exceeds 100 MiB.
    ''' </summary>
    Private Shared Sub CheckPackage(data As Byte())
        Using input As New MemoryStream(data, False), archive As New ZipArchive(input, ZipArchiveMode.Read)
            If archive.Entries.Count > 5000 OrElse archive.Entries.Sum(Function(entry) entry.Length) > 104857600L Then
                Throw New IO.InvalidDataException("Office preview exceeds safe expanded package limits.")
            End If
        End Using
    End Sub

    Public Shared Function Spreadsheet(data As Byte()) As Control
        CheckPackage(data)
        Dim root As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        Dim tabs As New WorkforceTabs With {.Dock = DockStyle.Fill, .Font = UiKit.F(10)}
        Using input As New MemoryStream(data, False), workbook As New XLWorkbook(input)
            For Each sheet In workbook.Worksheets.Take(30)
                Dim page As New TabPage(sheet.Name) With {.Padding = New Padding(4)}
                Dim grid = UiKit.Table()
                grid.ReadOnly = True
                grid.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
                ' LastCellUsed is Nothing on an empty sheet, which gives a 1×1 grid. A last used
                ' cell at row 800, column 10 gives 500 rows and 10 columns.
                Dim last = sheet.LastCellUsed()
                Dim columns = If(last Is Nothing, 1, Math.Min(60, last.Address.ColumnNumber))
                Dim rows = If(last Is Nothing, 1, Math.Min(500, last.Address.RowNumber))
                For column = 1 To columns
                    ' The header shows the sheet's own column letter, so column 28 appears as
                    ' "AB".
                    grid.Columns.Add("C" & column.ToString(), sheet.Column(column).ColumnLetter())
                    grid.Columns(column - 1).Width = 120
                Next
                For row = 1 To rows
                    Dim values(columns - 1) As Object
                    For column = 1 To columns
                        Dim cell = sheet.Cell(row, column)
                        ' A formula is shown as its A1 text with a leading "=" rather than its
                        ' computed value, so nothing in the workbook is calculated.
                        values(column - 1) = If(cell.HasFormula, "=" & cell.FormulaA1, cell.GetString())
                    Next
                    grid.Rows.Add(values)
                    ' Each row header holds the sheet row number, which stays aligned because rows
                    ' always start at 1.
                    grid.Rows(grid.Rows.Count - 1).HeaderCell.Value = row.ToString()
                Next
                grid.RowHeadersVisible = True
                grid.RowHeadersWidth = 55
                page.Controls.Add(grid)
                tabs.TabPages.Add(page)
            Next
        End Using
        Dim note = UiKit.Label("Read-only spreadsheet • first 30 sheets / 500 rows / 60 columns • formulas shown without execution", 9, False, UiKit.Muted)
        note.Dock = DockStyle.Top
        note.AutoSize = False
        note.Height = 42
        ' The note is added after the tabs so that it docks first and takes the top strip. The
        ' Fill-docked tabs then use the remaining space; reversing the order would let the tabs
        ' sit under the note.
        root.Controls.Add(tabs)
        root.Controls.Add(note)
        Return root
    End Function

    ''' <summary>
    ''' Joins every text node in document order and adds a line break after each closing element
    ''' whose local name matches. Because prefixes are ignored, "p" matches both Word and slide
    ''' paragraphs. DTDs are prohibited and the reader stops past 8 MiB of characters.
    ''' </summary>
    Private Shared Function ReadParagraphs(entry As ZipArchiveEntry, paragraphName As String) As String
        If entry.Length > 8388608L Then Throw New IO.InvalidDataException("Document section is too large to preview.")
        Dim buffer As New StringBuilder()
        Dim settings As New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = 8388608L
        }
        Using stream = entry.Open(), reader = XmlReader.Create(stream, settings)
            While reader.Read()
                If reader.NodeType = XmlNodeType.Text OrElse reader.NodeType = XmlNodeType.SignificantWhitespace Then buffer.Append(reader.Value)
                If reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = paragraphName Then buffer.AppendLine()
            End While
        End Using
        Return buffer.ToString()
    End Function

    Public Shared Function TextDocument(data As Byte(), extension As String) As Control
        CheckPackage(data)
        Dim tabs As New WorkforceTabs With {.Dock = DockStyle.Fill, .Font = UiKit.F(10)}
        Using input As New MemoryStream(data, False), archive As New ZipArchive(input, ZipArchiveMode.Read)
            ' ".docx" selects the body plus header and footer parts. Any other extension is read
            ' as slides, sorted by number so that slide10 follows slide2.
            Dim entries = If(extension = ".docx",
                archive.Entries.Where(Function(entry) entry.FullName = "word/document.xml" OrElse (entry.FullName.StartsWith("word/header", StringComparison.Ordinal) OrElse entry.FullName.StartsWith("word/footer", StringComparison.Ordinal)) AndAlso entry.FullName.EndsWith(".xml", StringComparison.Ordinal)),
                archive.Entries.Where(Function(entry) Regex.IsMatch(entry.FullName, "^ppt/slides/slide[0-9]+\.xml$")).OrderBy(Function(entry) Integer.Parse(Regex.Match(entry.Name, "[0-9]+").Value)))
            For Each entry In entries.Take(100)
                ' The body is titled "Document", and other parts use their file name, such as
                ' "header1" or "slide3".
                Dim page As New TabPage(If(entry.FullName = "word/document.xml", "Document", IO.Path.GetFileNameWithoutExtension(entry.Name)))
                Dim display As New RichTextBox With {
                    .Dock = DockStyle.Fill,
                    .ReadOnly = True,
                    .DetectUrls = False,
                    .ShortcutsEnabled = False,
                    .BackColor = Color.White,
                    .BorderStyle = BorderStyle.None,
                    .Font = UiKit.F(11),
                    .Text = ReadParagraphs(entry, "p")
                }
                page.Controls.Add(display)
                tabs.TabPages.Add(page)
            Next
        End Using
        ' This is reached when no part matched, for example a non-docx package with no slide
        ' parts.
        If tabs.TabPages.Count = 0 Then Throw New IO.InvalidDataException("No supported document content found.")
        Dim root As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        Dim note = UiKit.Label("Content preview • layout, images and embedded objects are not rendered", 9, False, UiKit.Muted)
        note.Dock = DockStyle.Top
        note.AutoSize = False
        note.Height = 34
        root.Controls.Add(tabs)
        root.Controls.Add(note)
        Return root
    End Function
End Class
