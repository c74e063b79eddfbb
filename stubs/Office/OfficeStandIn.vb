' Stand-in for desktop Word, Excel and PowerPoint, which LocalOfficeRender drives by late binding
' to export a PDF preview. There is no COM here: VB's CreateObject makes these classes by their
' ProgId. They hold only the members LocalOfficeRender calls, and the export hands the work to
' LibreOffice headless (soffice). Where LibreOffice is not installed the constructors throw, so
' LocalOfficeRender.IsInstalled answers False and the basic preview stays.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>The shared application part: the settings the caller sets, and Quit.</summary>
Public MustInherit Class OfficeApplication
    Public Property AutomationSecurity As Object
    Public Property DisplayAlerts As Object

    Protected Sub New()
        If Converter.Soffice() Is Nothing Then Throw New COMException("Office is not installed.")
    End Sub

    Public Sub Quit()
    End Sub
End Class

<ProgId("Word.Application")>
Public NotInheritable Class WordApplication
    Inherits OfficeApplication
    Public ReadOnly Property Options As New WordOptions()
    Public ReadOnly Property Documents As New OfficeFiles()
End Class

Public NotInheritable Class WordOptions
    Public Property UpdateLinksAtOpen As Object = False
End Class

<ProgId("Excel.Application")>
Public NotInheritable Class ExcelApplication
    Inherits OfficeApplication
    Public Property AskToUpdateLinks As Object
    Public ReadOnly Property Workbooks As New OfficeFiles()
End Class

<ProgId("PowerPoint.Application")>
Public NotInheritable Class PowerPointApplication
    Inherits OfficeApplication
    Public ReadOnly Property Presentations As New OfficeFiles()
End Class

''' <summary>Documents, Workbooks and Presentations: Open gives the opened file; Count the files still open.</summary>
Public NotInheritable Class OfficeFiles
    Friend ReadOnly Opened As New List(Of OfficeFile)

    Public ReadOnly Property Count As Integer
        Get
            Return Opened.Count
        End Get
    End Property

    Public Function Open(FileName As String, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                         Optional AddToRecentFiles As Object = Nothing, Optional Visible As Object = Nothing, Optional OpenAndRepair As Object = Nothing,
                         Optional UpdateLinks As Object = Nothing, Optional AddToMru As Object = Nothing) As OfficeFile
        If Not File.Exists(FileName) Then Throw New FileNotFoundException("Document not found.", FileName)
        Dim document = New OfficeFile(FileName, Me)
        Opened.Add(document)
        Return document
    End Function
End Class

''' <summary>An opened document; its PDF export runs LibreOffice.</summary>
Public NotInheritable Class OfficeFile
    Private ReadOnly source As String
    Private ReadOnly owner As OfficeFiles

    Friend Sub New(source As String, owner As OfficeFiles)
        Me.source = source
        Me.owner = owner
    End Sub

    ''' <summary>Word: (OutputFileName, ExportFormat 17 = PDF); Excel: (Type 0 = PDF, Filename).</summary>
    Public Sub ExportAsFixedFormat(first As Object, second As Object)
        Converter.ToPdf(source, CStr(If(TypeOf first Is String, first, second)))
    End Sub

    ''' <summary>PowerPoint: SaveAs(FileName, 32 = PDF).</summary>
    Public Sub SaveAs(FileName As String, FileFormat As Integer)
        If FileFormat <> 32 Then Throw New NotSupportedException("Only PDF export is available.")
        Converter.ToPdf(source, FileName)
    End Sub

    Public Sub Close(Optional SaveChanges As Object = Nothing)
        owner.Opened.Remove(Me)
    End Sub
End Class

Friend Module Converter
    Friend Function Soffice() As String
        For Each folder In (If(Environment.GetEnvironmentVariable("PATH"), "") & Path.PathSeparator & "/usr/bin").Split(Path.PathSeparator)
            If folder <> "" AndAlso File.Exists(Path.Combine(folder, "soffice")) Then Return Path.Combine(folder, "soffice")
        Next
        Return Nothing
    End Function

    ''' <summary>Converts source to a PDF at target, with a private LibreOffice profile so runs never share one.</summary>
    Friend Sub ToPdf(source As String, target As String)
        Dim work = Path.Combine(Path.GetDirectoryName(target), "soffice-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Try
            Dim start As New ProcessStartInfo(Soffice(), "-env:UserInstallation=" & New Uri(Path.Combine(work, "profile")).AbsoluteUri &
                                              " --headless --norestore --convert-to pdf --outdir """ & work & """ """ & source & """") With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using run = Process.Start(start)
                Dim output = run.StandardOutput.ReadToEndAsync(), errors = run.StandardError.ReadToEndAsync()
                If Not run.WaitForExit(120000) Then
                    run.Kill()
                    Throw New TimeoutException("Office export did not finish.")
                End If
                Dim pdf = Path.Combine(work, Path.GetFileNameWithoutExtension(source) & ".pdf")
                If run.ExitCode <> 0 OrElse Not File.Exists(pdf) Then Throw New COMException("Office could not export the document. " & errors.Result & output.Result)
                File.Move(pdf, target)
            End Using
        Finally
            Directory.Delete(work, True)
        End Try
    End Sub
End Module
