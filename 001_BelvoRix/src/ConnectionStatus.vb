Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

Friend Module ConnectionStatus
    ''' <summary>
    ''' Each value starts as "Unknown" and stays that way if its probe throws.
    ''' </summary>
    Friend Function ReadWindowsStatus() As (LocalNetwork As String, ExternalDevice As String)
        Dim localValue As String = "Unknown"
        Dim externalValue As String = "Unknown"
        Try
            localValue = If(NetworkInterface.GetIsNetworkAvailable(), "Connected", "Disconnected")
        Catch ex As Exception
            localValue = "Unknown"
        End Try

        Dim manager As Object = Nothing
        Try
            ' Creates the COM object for this CLSID and reads its IsConnectedToInternet property
            ' by late binding, so no interop types are needed. Elsewhere (Mono) creating the COM
            ' object aborts the process instead of throwing, so it is not attempted.
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Throw New PlatformNotSupportedException()
            manager = Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("DCB00C01-570F-4A9B-8D69-199FDBA5723B"), True))
            externalValue = If(CBool(manager.GetType().InvokeMember("IsConnectedToInternet", Reflection.BindingFlags.GetProperty, Nothing, manager, Nothing)), "Connected", "Disconnected")
        Catch ex As Exception
            ' When the internet probe fails but the local probe found no network, the external
            ' value is set to Disconnected instead of staying Unknown.
            If localValue = "Disconnected" Then externalValue = "Disconnected"
        Finally
            ' Releases the COM reference whether or not the probe succeeded.
            If manager IsNot Nothing AndAlso Marshal.IsComObject(manager) Then Marshal.ReleaseComObject(manager)
        End Try
        Return (localValue, externalValue)
    End Function
End Module
