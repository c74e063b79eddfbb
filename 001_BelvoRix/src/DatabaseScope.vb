''' <summary>Transactional repository scope for the selected store, including network lock and publish.</summary>
Friend NotInheritable Class DatabaseScope
    Implements IDisposable
    Friend ReadOnly Property Connection As Microsoft.Data.Sqlite.SqliteConnection
    Dim closed As Boolean, publish As Boolean = True

    ''' <summary>
    ''' Takes the network lock before opening the connection. If the open fails, it releases the
    ''' lock without publishing, because a constructor that throws never reaches Dispose.
    ''' </summary>
    Friend Sub New()
        NetworkSync.Enter()
        Try : Connection = Database.OpenRaw()
        Catch : NetworkSync.Leave(False) : Throw : End Try
    End Sub

    ''' <summary>Prevents publish; the network workspace remains only as recovery/pending state.</summary>
    Friend Sub Abort()
        publish = False
    End Sub

    ''' <summary>
    ''' Runs only once. It publishes unless Abort was called or disposing the connection threw.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If closed Then Return
        closed = True : Try : Connection.Dispose()
        Catch : publish = False : Throw : Finally : NetworkSync.Leave(publish) : End Try
    End Sub
End Class
