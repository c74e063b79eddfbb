Partial Class PersonnelPhotoEditor

    Private ReadOnly canvas As Panel
    Private ReadOnly zoomBar As TrackBar
    Private ReadOnly live As PictureBox

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If live IsNot Nothing AndAlso live.Image IsNot Nothing Then live.Image.Dispose()
            If source IsNot Nothing Then source.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
