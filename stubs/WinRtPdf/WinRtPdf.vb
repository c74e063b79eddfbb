' Stand-in for the WinRT types Windows.Data.Pdf and Windows.Storage.Streams, which .NET Framework
' under Mono does not have. It holds only the members PersonnelPdfViewer calls, and renders real
' PDF pages through pdfium (the Docnet.Core package) to PNG, as Windows' PdfPage does.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports Docnet.Core
Imports Docnet.Core.Models

Namespace Windows.Storage.Streams
    ''' <summary>A growable in-memory byte stream.</summary>
    Public NotInheritable Class InMemoryRandomAccessStream
        Implements IDisposable
        Friend ReadOnly Data As New MemoryStream()

        Public ReadOnly Property Size As ULong
            Get
                Return CULng(Data.Length)
            End Get
        End Property

        Public Sub Seek(position As ULong)
            Data.Position = CLng(position)
        End Sub

        Public Function GetInputStreamAt(position As ULong) As InputStream
            Return New InputStream(Me, CLng(position))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Data.Dispose()
        End Sub
    End Class

    ''' <summary>A read position on an InMemoryRandomAccessStream.</summary>
    Public NotInheritable Class InputStream
        Friend ReadOnly Source As InMemoryRandomAccessStream
        Friend Position As Long

        Friend Sub New(source As InMemoryRandomAccessStream, position As Long)
            Me.Source = source : Me.Position = position
        End Sub
    End Class

    ''' <summary>Buffers bytes and writes them to the stream at StoreAsync.</summary>
    Public NotInheritable Class DataWriter
        Implements IDisposable
        Private stream As InMemoryRandomAccessStream
        Private ReadOnly pending As New MemoryStream()

        Public Sub New(stream As InMemoryRandomAccessStream)
            Me.stream = stream
        End Sub

        Public Sub WriteBytes(value As Byte())
            pending.Write(value, 0, value.Length)
        End Sub

        Public Function StoreAsync() As Task(Of UInteger)
            Dim count = CUInt(pending.Length)
            pending.WriteTo(stream.Data)
            pending.SetLength(0)
            Return Task.FromResult(count)
        End Function

        Public Sub DetachStream()
            stream = Nothing
        End Sub

        ''' <summary>Closes the stream unless it was detached, as the WinRT writer does.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If stream IsNot Nothing Then stream.Dispose()
            pending.Dispose()
        End Sub
    End Class

    ''' <summary>Loads bytes from an input stream and hands them out.</summary>
    Public NotInheritable Class DataReader
        Implements IDisposable
        Private ReadOnly input As InputStream
        Private loaded As Byte() = {}

        Public Sub New(input As InputStream)
            Me.input = input
        End Sub

        ''' <summary>
        ''' Each call in this stub replaces the bytes loaded earlier; WinRT's DataReader adds newly
        ''' loaded bytes to those not yet read.
        ''' </summary>
        Public Function LoadAsync(count As UInteger) As Task(Of UInteger)
            Dim source = input.Source.Data
            Dim available = CInt(Math.Max(0L, Math.Min(CLng(count), source.Length - input.Position)))
            loaded = New Byte(available - 1) {}
            source.Position = input.Position
            source.Read(loaded, 0, available)
            input.Position += available
            Return Task.FromResult(CUInt(available))
        End Function

        Public Sub ReadBytes(value As Byte())
            ' In this stub a short load leaves the rest of value untouched and nothing is
            ' consumed; WinRT's DataReader consumes what it reads and throws when fewer bytes are
            ' loaded than value needs.
            Array.Copy(loaded, value, Math.Min(loaded.Length, value.Length))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' In this stub Dispose only zeroes the loaded bytes, whereas WinRT's DataReader closes
            ' its input stream on Dispose unless the stream was detached.
            Array.Clear(loaded, 0, loaded.Length)
        End Sub
    End Class
End Namespace

Namespace Windows.Data.Pdf
    Public NotInheritable Class PdfPageRenderOptions
        Public Property DestinationWidth As UInteger
    End Class

    Public NotInheritable Class PdfDocument
        Friend ReadOnly Bytes As Byte()
        Public ReadOnly Property PageCount As UInteger

        Private Sub New(bytes As Byte())
            Me.Bytes = bytes
            Using reader = DocLib.Instance.GetDocReader(bytes, New PageDimensions(1.0))
                PageCount = CUInt(reader.GetPageCount())
            End Using
        End Sub

        ''' <summary>Reads the whole stream from its current position and parses it; a damaged file throws.</summary>
        Public Shared Function LoadFromStreamAsync(stream As Windows.Storage.Streams.InMemoryRandomAccessStream) As Task(Of PdfDocument)
            Dim copy As New MemoryStream()
            stream.Data.CopyTo(copy)
            Return Task.FromResult(New PdfDocument(copy.ToArray()))
        End Function

        Public Function GetPage(index As UInteger) As PdfPage
            If index >= PageCount Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return New PdfPage(Me, CInt(index))
        End Function
    End Class

    Public NotInheritable Class PdfPage
        Implements IDisposable
        Private ReadOnly document As PdfDocument
        Private ReadOnly index As Integer

        Friend Sub New(document As PdfDocument, index As Integer)
            Me.document = document : Me.index = index
        End Sub

        ''' <summary>Renders the page as PNG; with DestinationWidth set the height keeps the page's proportions.</summary>
        Public Function RenderToStreamAsync(output As Windows.Storage.Streams.InMemoryRandomAccessStream, options As PdfPageRenderOptions) As Task
            Dim scale = 1.0
            If options IsNot Nothing AndAlso options.DestinationWidth > 0UI Then
                Using reader = DocLib.Instance.GetDocReader(document.Bytes, New PageDimensions(1.0)), page = reader.GetPageReader(index)
                    scale = options.DestinationWidth / Math.Max(1, page.GetPageWidth())
                End Using
            End If
            Using reader = DocLib.Instance.GetDocReader(document.Bytes, New PageDimensions(scale)), page = reader.GetPageReader(index)
                Dim width = page.GetPageWidth(), height = page.GetPageHeight()
                Dim pixels = page.GetImage()
                Using bitmap As New Bitmap(width, height, PixelFormat.Format32bppArgb)
                    Dim area = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                    Marshal.Copy(pixels, 0, area.Scan0, pixels.Length)
                    bitmap.UnlockBits(area)
                    ' pdfium leaves unpainted paper transparent; the page is drawn on white.
                    Using paper As New Bitmap(width, height), g = Graphics.FromImage(paper)
                        g.Clear(Color.White)
                        g.DrawImage(bitmap, 0, 0, width, height)
                        paper.Save(output.Data, ImageFormat.Png)
                    End Using
                End Using
            End Using
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Releases nothing in this stub; WinRT's PdfPage frees its page on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
