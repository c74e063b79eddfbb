Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Xml

''' <summary>
''' Converts an Office Open XML package (.docx, .xlsx or .pptx) to PDF bytes for preview. It screens
''' the zip package first, then writes it to a fresh folder under StorageMaintenance.OfficeRoot. It
''' drives the installed Office application through late-bound COM to export the PDF and reads the
''' result back. CheckPackage runs before any file is written or Office is started, so a refused
''' package never reaches the application. The Finally block closes the document, restores Word's
''' link option, quits and releases the COM objects, then deletes the folder; a failed delete
''' surfaces as PreviewCleanupException naming the folder.
''' </summary>
Friend NotInheritable Class LocalOfficeRender

    Public Sub New()
    End Sub


    Public NotInheritable Class PreviewCleanupException
        Inherits IOException
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' The match is exact and case-sensitive, so ".DOCX" throws here. That means IsInstalled also
    ''' throws, rather than returning False, for any unsupported extension.
    ''' </summary>
    Private Shared Function OfficeProgId(ext As String) As String
        Select Case ext
            Case ".docx" : Return "Word.Application"
            Case ".xlsx" : Return "Excel.Application"
            Case ".pptx" : Return "PowerPoint.Application"
            Case Else : Throw New ArgumentException("Unsupported Office format.")
        End Select
    End Function

    Public Shared Function IsInstalled(ext As String) As Boolean
        Return OfficeType(OfficeProgId(ext)) IsNot Nothing
    End Function

    ''' <summary>
    ''' The registered application for a ProgId. Without COM activation (Mono), CreateObject makes
    ''' the program's class that carries the ProgId; Nothing when there is none.
    ''' </summary>
    Private Shared Function OfficeType(progId As String) As Type
        Try
            Return Type.GetTypeFromProgID(progId)
        Catch ex As NotImplementedException
            Try
                Return CreateObject(progId).GetType()
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Every refusal is an InvalidDataException, and bytes that are not a zip make ZipArchive
    ''' throw. The size total adds each entry's declared uncompressed length in entry order and
    ''' fails as soon as the running sum passes the cap. Name checks use the lowercased full path,
    ''' and most are substring matches anywhere in it.
    ''' </summary>
    Private Shared Sub CheckPackage(data As Byte())
        Using buffer = New MemoryStream(data, False), archive = New ZipArchive(buffer, ZipArchiveMode.Read)
            Dim total As Long = 0
            If archive.Entries.Count > 5000 Then Throw New InvalidDataException("Office package has too many entries.")
            For Each entry In archive.Entries
                total += entry.Length
                If total > 104857600L Then Throw New InvalidDataException("Office package exceeds preview size limit.")
                Dim name = entry.FullName.ToLowerInvariant()
                If name.Contains("vbaproject") OrElse name.Contains("/activex/") OrElse name.Contains("/embeddings/") OrElse name.Contains("/externallinks/") OrElse name = "xl/connections.xml" OrElse name.Contains("/querytables/") Then Throw New InvalidDataException("Active or linked content is not opened automatically.")
                If name.EndsWith(".rels", StringComparison.Ordinal) Then
                    If entry.Length > 2097152L Then Throw New InvalidDataException("Office relationship file exceeds preview limit.")
                    Using relationships = entry.Open()
                        ' Prohibiting DTDs, using no resolver and capping characters bound the
                        ' work done parsing each relationship part.
                        Dim settings = New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = 2000000}
                        Using reader = XmlReader.Create(relationships, settings)
                            Do While reader.Read()
                                ' An external relationship passes only if its Type ends in
                                ' /hyperlink; a missing Type is treated as empty and refused.
                                If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "Relationship" AndAlso String.Equals(reader.GetAttribute("TargetMode"), "External", StringComparison.OrdinalIgnoreCase) AndAlso Not If(reader.GetAttribute("Type"), "").EndsWith("/hyperlink", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("External document links are not opened automatically.")
                            Loop
                        End Using
                    End Using
                End If
            Next
        End Using
    End Sub

    Public Shared Function ToPdf(data As Byte(), ext As String) As Byte()
        CheckPackage(data)
        Dim officeType = LocalOfficeRender.OfficeType(OfficeProgId(ext)) : If officeType Is Nothing Then Throw New InvalidOperationException("Install the desktop Microsoft Office application for formatted preview. Basic preview remains available.")
        ' A new GUID folder per call keeps concurrent previews from sharing files.
        Dim work = Path.Combine(StorageMaintenance.OfficeRoot, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Dim source = Path.Combine(work, "document" & ext), pdf = Path.Combine(work, "preview.pdf")
        Dim app As Object = Nothing, doc As Object = Nothing, links As Object = Nothing, lock As FileStream = Nothing
        Try
            ' CreateNew with FileShare.None holds an exclusive marker in the folder until just
            ' before it is deleted.
            lock = New FileStream(Path.Combine(work, "preview.lock"), FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None)
            File.WriteAllBytes(source, data)
            app = Activator.CreateInstance(officeType)
            app.AutomationSecurity = 3
            Select Case ext
                Case ".docx"
                    app.DisplayAlerts = 0
                    ' UpdateLinksAtOpen is an application-wide Word option, so its prior value is
                    ' saved here and restored in Finally.
                    links = app.Options.UpdateLinksAtOpen
                    app.Options.UpdateLinksAtOpen = False
                    doc = app.Documents.Open(FileName:=source, ConfirmConversions:=False, ReadOnly:=True, AddToRecentFiles:=False, Visible:=False, OpenAndRepair:=False)
                    doc.ExportAsFixedFormat(pdf, 17)
                Case ".xlsx"
                    app.DisplayAlerts = False : app.AskToUpdateLinks = False
                    doc = app.Workbooks.Open(Filename:=source, UpdateLinks:=0, ReadOnly:=True, AddToMru:=False)
                    doc.ExportAsFixedFormat(0, pdf)
                Case ".pptx"
                    doc = app.Presentations.Open(source, -1, 0, 0)
                    doc.SaveAs(pdf, 32)
            End Select
            ' The output is held to the same byte cap as the package input before it is loaded
            ' into memory.
            If New FileInfo(pdf).Length > 104857600L Then Throw New IOException("Rendered PDF is too large.")
            Return File.ReadAllBytes(pdf)
        Finally
            ' Close failures are swallowed so that release, quit and folder deletion still run.
            ' PowerPoint's Close is called without arguments, while the other applications get
            ' False to discard changes.
            If doc IsNot Nothing Then
                Try
                    If ext = ".pptx" Then doc.Close() Else doc.Close(False)
                Catch
                Finally
                    If Marshal.IsComObject(doc) Then Marshal.FinalReleaseComObject(doc)
                End Try
            End If
            If app IsNot Nothing Then
                Try
                    If ext = ".docx" AndAlso links IsNot Nothing Then
                        Try
                            app.Options.UpdateLinksAtOpen = links
                        Catch
                        End Try
                    End If
                    If ext <> ".pptx" OrElse app.Presentations.Count = 0 Then app.Quit()
                Catch
                Finally
                    If Marshal.IsComObject(app) Then Marshal.FinalReleaseComObject(app)
                End Try
            End If
            Try
                If lock IsNot Nothing Then lock.Dispose()
                ' Throwing from this Finally replaces both a PDF already being returned and any
                ' exception raised earlier in the Try.
                Directory.Delete(work, True)
            Catch ex As Exception
                Throw New PreviewCleanupException("Temporary Office preview could not be removed. IT must clean up " & work, ex)
            End Try
        End Try
    End Function

End Class
