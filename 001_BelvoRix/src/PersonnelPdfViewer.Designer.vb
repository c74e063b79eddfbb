Partial Class PersonnelPdfViewer
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ended = True
            Array.Clear(data, 0, data.Length)
            If picture IsNot Nothing AndAlso picture.Image IsNot Nothing Then
                Dim oldImage = picture.Image
                picture.Image = Nothing
                oldImage.Dispose()
            End If
            If Not busy Then ReleaseBuffer()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly picture As PictureBox
    Private ReadOnly message As Label
    Private ReadOnly previous As Button
    Private ReadOnly following As Button
    Private ReadOnly zoom As ComboBox
End Class
