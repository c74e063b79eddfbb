Imports System.Drawing.Printing

Friend NotInheritable Class FormPrintPreview

    ''' <summary>Snapshot print/preview of a form: the same checklist canvas formatting, sliced across as many pages as the fields need, bordered grid cells with the company-green header, framed field values, and (when stages are supplied) the audit signature stripes stamped after the fields.</summary>
    Public Shared Sub Show(owner As IWin32Window, title As String, fields As IEnumerable(Of PersonnelFieldLayout), answers As Dictionary(Of String, String), Optional marks As Dictionary(Of String, SignatureStore.Mark) = Nothing, Optional stages As String() = Nothing)
        ' The parameters are copied into locals that the PrintPage and BeginPrint lambdas below
        ' capture, so every page render reads the same inputs.
        Dim formTitle = title
        Dim formAnswers = answers
        Dim sigMarks = marks
        Dim formStages = stages
        Dim canvas = fields.ToList()
        Dim sigRowY As Integer, boxW As Integer
        If formStages IsNot Nothing AndAlso formStages.Length > 0 Then
            ' Signature boxes start 16 units below the lowest field bottom, or at Y=16 when there
            ' are no fields. This keeps them clear of every field box.
            sigRowY = If(canvas.Count = 0, 16, canvas.Max(Function(f) f.Y + f.Height) + 16)
            boxW = 230
            ' Stages are laid out three per row, in 238-unit steps across (230 wide plus an 8 gap)
            ' and 108-unit steps down. For example, stage index 4 gets X = 16 + 1*238 = 254 and Y
            ' = sigRowY + 108.
            For s = 0 To formStages.Length - 1
                ' Each stage becomes an ordinary layout entry with a reserved Id prefix. This lets
                ' the grid, column and paging code handle it like a field, and the drawing loop
                ' tells it apart later by that prefix.
                canvas.Add(New PersonnelFieldLayout With {.Id = "__TALRENO_SIGN_" & formStages(s), .Label = formStages(s) & " signature",
                        .X = 16 + (s Mod 3) * (boxW + 8), .Y = sigRowY + (s \ 3) * 108, .Width = boxW, .Height = 100})
            Next
        End If
        ' The Y-then-X order matters: the band grouping in the first PrintPage call walks this
        ' array and starts a new band only when a field begins at or below everything seen so far.
        Dim fieldList = canvas.OrderBy(Function(f) f.Y).ThenBy(Function(f) f.X).ToArray()
        ' With no fields and no stages there is nothing to lay out, so the method returns without
        ' building a document or opening the preview.
        If fieldList.Length = 0 Then Exit Sub
        Using pd As New PrintDocument
            ' This fails early, before the preview opens, because PrintDocument needs a valid
            ' printer to render pages.
            If Not pd.PrinterSettings.IsValid Then Throw New InvalidOperationException("Install a printer or Microsoft Print to PDF first.")
            pd.DocumentName = "TALRENO - " & If(formTitle.Trim = "", "Custom form", formTitle)
            pd.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)

            ' State shared by every PrintPage call. pageRows holds the field blocks, one per grid
            ' page. zoom is the page scale fixed on the first page. pageIndex counts the pages
            ' already rendered, including continuation pages.
            Dim pageIndex = 0, pageRows As New List(Of List(Of PersonnelFieldLayout)), zoom As Single = 1
            ' notes collects each label/value text that was cut off in a cell. overflow is the
            ' not-yet-printed part of those texts, consumed by continuation pages.
            Dim notes As New List(Of String), overflow = ""

            ' The preview can render the document more than once, so every pass resets the page
            ' counter, blocks, notes and overflow. Otherwise the blocks and notes would pile up
            ' across renders.
            AddHandler pd.BeginPrint, Sub(beginSender, beginE)
                                          pageIndex = 0
                                          pageRows.Clear()
                                          notes.Clear()
                                          overflow = ""
                                      End Sub
            AddHandler pd.PrintPage, Sub(printSender, printE)
                                         Dim tb = printE.MarginBounds, g = printE.Graphics
                                         ' Fallback page once the column blocks are exhausted: text that doesn't fit keeps going
                                         If pageIndex >= pageRows.Count AndAlso pageRows.Count > 0 Then
                                             ' A continuation page prints overflow text at full
                                             ' width in a plain font, with no grid. It is reached
                                             ' only after every field block has its page.
                                             Using tf As New Font("Segoe UI", 14, FontStyle.Bold), bf As New Font("Segoe UI", 10)
                                                 Using sf As New StringFormat() With {.FormatFlags = StringFormatFlags.LineLimit, .Trimming = StringTrimming.None}
                                                     g.DrawString("TALRENO | Form text continuation", tf, Brushes.Black, tb.Left, tb.Top)
                                                     Dim slot = New RectangleF(tb.Left, tb.Top + 32, tb.Width, tb.Height - 62), cf, cl As Integer
                                                     ' MeasureString reports in cf how many characters
                                                     ' fit in the slot. Only that many are drawn, and the
                                                     ' rest carries over.
                                                     g.MeasureString(overflow, bf, slot.Size, sf, cf, cl)
                                                     ' If no character fits, the remaining text could
                                                     ' never shrink and pages would be requested forever,
                                                     ' so rendering stops with an error.
                                                     If cf <= 0 Then Throw New InvalidOperationException("Printer margins leave no printable text area.")
                                                     cf = Math.Min(cf, overflow.Length)
                                                     g.DrawString(overflow.Substring(0, cf), bf, Brushes.Black, slot, sf)
                                                     ' Leading whitespace of the remainder is dropped so
                                                     ' the next continuation page does not begin with a
                                                     ' stray line break.
                                                     overflow = overflow.Substring(cf).TrimStart
                                                     g.DrawString("Page " & (pageIndex + 1).ToString, bf, Brushes.Black, tb.Left, tb.Bottom - 20)
                                                 End Using
                                             End Using
                                             pageIndex += 1
                                             ' Continuation pages keep coming until every
                                             ' character of the overflow text has been printed.
                                             printE.HasMorePages = overflow.Length > 0
                                             Exit Sub
                                         End If

                                         ' Writing area: at least a phone portrait template wide, wider when the fields reach further
                                         Dim phoneScreenWidth = 760
                                         ' The writing width is at least 760 layout units. It
                                         ' grows to the rightmost field edge plus 16 of padding so
                                         ' no field is cut off at the right.
                                         Dim writeWidth = Math.Max(phoneScreenWidth, fieldList.Max(Function(f) f.X + f.Width + 16))
                                         ' Slide the fields into column blocks on the first page so each row of detail prints large and legible
                                         If pageRows.Count = 0 Then
                                             ' The zoom is fixed once, on the first grid page, so
                                             ' the margin width maps exactly onto writeWidth. For
                                             ' example, a 770-wide margin area and a writeWidth of
                                             ' 760 give zoom ≈ 1.013.
                                             zoom = CSng(tb.Width) / writeWidth
                                             ' colHeight is the usable page height in layout
                                             ' units, after taking off 92 for the header bar, its
                                             ' gap and the footer. For example, (1020 - 92) /
                                             ' 1.013 ≈ 916.
                                             Dim colHeight As Single = (tb.Height - 92) / zoom, columns As New List(Of List(Of PersonnelFieldLayout))
                                             Dim current As New List(Of PersonnelFieldLayout), lowest = -1
                                             For Each fld In fieldList
                                                 ' A field whose top is at or below the lowest bottom
                                                 ' so far closes the current band, because no earlier
                                                 ' field overlaps it vertically. For example, fields
                                                 ' at Y=0 H=40 and Y=10 H=50 give lowest = 60, so a
                                                 ' field at Y=60 starts a new band.
                                                 If current.Count > 0 AndAlso fld.Y >= lowest Then columns.Add(current) : current = New List(Of PersonnelFieldLayout) : lowest = -1
                                                 current.Add(fld)
                                                 lowest = Math.Max(lowest, fld.Y + fld.Height)
                                             Next
                                             If current.Count > 0 Then columns.Add(current)
                                             Dim block As New List(Of PersonnelFieldLayout), blockTop = 0
                                             For Each c In columns
                                                 Dim bottom = c.Max(Function(f) f.Y + f.Height)
                                                 ' Bands are packed into one page block until the
                                                 ' span from the block's first top to this band's
                                                 ' bottom would exceed colHeight. A single band
                                                 ' taller than a page still gets a block of its own.
                                                 If block.Count > 0 AndAlso bottom - blockTop > colHeight Then pageRows.Add(block) : block = New List(Of PersonnelFieldLayout)
                                                 If block.Count = 0 Then blockTop = c(0).Y
                                                 block.AddRange(c)
                                             Next
                                             If block.Count > 0 Then pageRows.Add(block)
                                         End If
                                         ' Each block is drawn relative to its own top field, so
                                         ' every page starts right under the header. The scale
                                         ' below keeps the page zoom unless the block is taller
                                         ' than the area left on the page.
                                         Dim rows = pageRows(pageIndex), originY = rows.Min(Function(f) f.Y)
                                         ' Keep the page zoom, shrinking further only when the block is taller than the page
                                         Dim scale As Single = Math.Min(zoom, CSng(tb.Height - 92) / Math.Max(1, rows.Max(Function(f) f.Y + f.Height) - originY))

                                         ' The fill brush draws both the header bar and the label
                                         ' text, so labels share the header colour.
                                         Using titleFont As New Font("Segoe UI", 15, FontStyle.Bold), labelFont As New Font("Segoe UI", 9), fillBrush As New SolidBrush(UiKit.Forest), border As New Pen(Color.FromArgb(174, 158, 194))
                                             ' Company-green header bar carrying the form title
                                             g.FillRectangle(fillBrush, tb.Left, tb.Top, tb.Width, 48)
                                             g.DrawString("NORTHWIND PUBLIC SAFETY DEPARTMENT", labelFont, Brushes.White, tb.Left + 8, tb.Top + 5)
                                             ' A blank or whitespace title is replaced with a
                                             ' generic form name. The same substitution is used
                                             ' for the document name.
                                             g.DrawString(If(formTitle.Trim = "", "Custom form", formTitle), titleFont, Brushes.White, New RectangleF(tb.Left + 8, tb.Top + 19, tb.Width - 16, 29))

                                             Using sf As New StringFormat With {.Trimming = StringTrimming.EllipsisWord, .FormatFlags = StringFormatFlags.LineLimit}
                                                 For Each fld In rows
                                                     ' Cells are placed 60 units below the margin top,
                                                     ' which leaves 12 below the 48-unit header bar.
                                                     Dim rect = New RectangleF(tb.Left + fld.X * scale, tb.Top + 60 + (fld.Y - originY) * scale, fld.Width * scale, fld.Height * scale)
                                                     g.FillRectangle(Brushes.White, rect)
                                                     g.DrawRectangle(border, rect.X, rect.Y, rect.Width, rect.Height)
                                                     ' The label band is 34% of the cell height, capped
                                                     ' at 24. A 100-high cell gets 24 and a 40-high cell
                                                     ' gets 13.6.
                                                     Dim bandHeight = Math.Min(rect.Height * 0.34F, 24)
                                                     g.FillRectangle(Brushes.WhiteSmoke, rect.X, rect.Y, rect.Width, bandHeight)
                                                     ' Fonts follow the scale but are clamped. The label
                                                     ' size is 14*scale kept within 6..10 points, so at
                                                     ' scale 1.0 it is 10.
                                                     Using labelF As New Font("Segoe UI", Math.Max(6, Math.Min(10, 14 * scale)), FontStyle.Bold)
                                                         Using hintF As New Font("Segoe UI", Math.Max(6, Math.Min(9, 12 * scale)))
                                                             Dim labelText = fld.Label & If(fld.Required, " *", ""), labelBar = New RectangleF(rect.X + 3, rect.Y + 2, Math.Max(1, rect.Width - 6), Math.Max(1, bandHeight - 2)) : Dim lf, ll As Integer
                                                             ' lf records how many label characters fit in the
                                                             ' band. It is compared after drawing to decide
                                                             ' whether the cell needs a continuation note.
                                                             g.MeasureString(labelText, labelF, labelBar.Size, sf, lf, ll)
                                                             g.DrawString(labelText, labelF, fillBrush, labelBar, sf)
                                                             Dim stored = ""
                                                             ' Answers are looked up by field Id. A missing
                                                             ' dictionary or key leaves stored empty.
                                                             If formAnswers IsNot Nothing Then formAnswers.TryGetValue(fld.Id, stored)   ' value sits in the value tile under the label band
                                                             ' Unanswered List, Yes/No and Date fields show their
                                                             ' choices or format as a hint. Other kinds stay
                                                             ' empty and get a writing line.
                                                             If String.IsNullOrEmpty(stored) Then stored = If(fld.Kind = "List", fld.Choices.Replace("|", " / "),
                                                                                                              If(fld.Kind = "Yes/No", "Yes / No",
                                                                                                                 If(fld.Kind = "Date", "MM-DD-YYYY", "")))
                                                             ' Stage sign-off blocks draw the recorded signature, or a blank signing line
                                                             Dim valueBox = New RectangleF(rect.X + 3, rect.Y + bandHeight + 2, Math.Max(1, rect.Width - 6), Math.Max(1, rect.Height - bandHeight - 4)) : Dim vf, vl As Integer
                                                             ' A signature box is recognised by its reserved Id
                                                             ' prefix, and only when stages were passed in.
                                                             ' Without stages, such an Id is drawn as a normal
                                                             ' field.
                                                             If formStages IsNot Nothing AndAlso fld.Id.StartsWith("__TALRENO_SIGN_", StringComparison.Ordinal) Then
                                                                 Dim m As SignatureStore.Mark = Nothing
                                                                 If sigMarks IsNot Nothing AndAlso sigMarks.TryGetValue(fld.Id.Substring("__TALRENO_SIGN_".Length), m) Then
                                                                     ' The bottom 13 units of the value box are kept free
                                                                     ' for the signer line drawn under the signature.
                                                                     SignatureStore.Draw(g, m, New RectangleF(valueBox.X, valueBox.Y, valueBox.Width, Math.Max(1, valueBox.Height - 13)))
                                                                     ' The caption shows the first ten characters of
                                                                     ' SignedUtc, so the stored stamp must be at least
                                                                     ' that long.
                                                                     g.DrawString(m.ActorName & " | " & m.SignedUtc.Substring(0, 10), hintF, Brushes.Black, New RectangleF(valueBox.X, valueBox.Bottom - 12, valueBox.Width, 12), sf)
                                                                 Else
                                                                     ' When no mark is recorded for the stage, a line is
                                                                     ' drawn 3 units above the box bottom for a
                                                                     ' handwritten signature.
                                                                     g.DrawLine(border, valueBox.Left, valueBox.Bottom - 3, valueBox.Right, valueBox.Bottom - 3)
                                                                 End If
                                                             Else
                                                                 ' Help text, when present, is shown above the answer
                                                                 ' on its own line, and both share the value box.
                                                                 Dim valueText = If(fld.HelpText = "", stored, fld.HelpText & vbLf & stored)
                                                                 g.MeasureString(valueText, hintF, valueBox.Size, sf, vf, vl)
                                                                 g.DrawString(valueText, hintF, Brushes.Black, valueBox, sf)
                                                                 ' If the label or the value was cut short, the full
                                                                 ' pair is queued so it can be printed in full on
                                                                 ' continuation pages.
                                                                 If lf < labelText.Length OrElse vf < valueText.Length Then notes.Add(labelText & vbCrLf & valueText)
                                                                 ' A writing line is drawn only when there is neither
                                                                 ' an answer nor a hint placeholder.
                                                                 If stored = "" Then g.DrawLine(border, valueBox.Left, valueBox.Bottom - 3, valueBox.Right, valueBox.Bottom - 3)
                                                             End If
                                                         End Using
                                                     End Using
                                                 Next
                                             End Using

                                             ' The footer carries today's date and the page
                                             ' number. It flags the continuation pages once any
                                             ' cell on this or an earlier page was cut short.
                                             g.DrawString("TALRENO Workforce  |  " & Date.Today.ToString("MM-dd-yyyy") & "  |  Page " & (pageIndex + 1).ToString & If(notes.Count > 0, "  |  See text continuation", ""),
                                                          labelFont, fillBrush, tb.Left, tb.Bottom - 20)
                                         End Using
                                         pageIndex += 1
                                         ' Queued notes become the overflow text only after the
                                         ' last grid page, joined with blank lines between them,
                                         ' so continuation pages always follow the grid.
                                         If pageIndex = pageRows.Count AndAlso notes.Count > 0 Then overflow = String.Join(vbCrLf & vbCrLf, notes)
                                         ' More pages are requested while grid blocks remain or
                                         ' overflow text is waiting, and the overflow is handled
                                         ' at the top of this handler.
                                         printE.HasMorePages = pageIndex < pageRows.Count OrElse overflow.Length > 0
                                     End Sub

            ' The dialog drives BeginPrint and PrintPage on the document. Disposing it here,
            ' inside the document's Using, keeps the document alive for the whole preview.
            Using pv As New PrintPreviewDialog With {.Document = pd, .Size = New Size(1100, 800), .StartPosition = FormStartPosition.CenterParent, .UseAntiAlias = True}
                pv.ShowDialog(owner)
            End Using
        End Using
    End Sub

End Class
