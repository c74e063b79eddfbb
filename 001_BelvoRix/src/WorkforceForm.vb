Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Public Class WorkforceForm
    Inherits Form

    ''' <summary>
    ''' Loaded once and shared by every instance, so the resource is read only once per process.
    ''' </summary>
    Private Shared ReadOnly BrandingIcon As Icon = LoadBrandingIcon()

    Public Sub New()
        Icon = BrandingIcon
    End Sub

    Private Shared Function LoadBrandingIcon() As Icon
        Using imageStream As Stream = GetType(WorkforceForm).Assembly.GetManifestResourceStream("TALRENO.Workforce.ApplicationIcon")
            If imageStream Is Nothing Then Return SystemIcons.Application

            Using icon As New Icon(imageStream)
                ' Icon stays bound to its source stream, so a clone is returned and the original
                ' is disposed with the stream. A missing resource falls back to the stock
                ' application icon.
                Return DirectCast(icon.Clone(), Icon)
            End Using
        End Using
    End Function
End Class
