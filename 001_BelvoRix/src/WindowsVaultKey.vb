Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal

''' <summary>
''' Holds only shared members, and the private constructor keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class WindowsVaultKey
    Private Sub New()
    End Sub

    Private Const Silent As UInteger = &H40

    ''' <summary>
    ''' Builds a descriptor handle from a rule string such as "LOCAL=user" or "SID=..."; Check turns
    ''' the returned status into an exception.
    ''' </summary>
    <DllImport("ncrypt.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function NCryptCreateProtectionDescriptor(
        rule As String,
        flags As UInteger,
        ByRef handle As IntPtr) As Integer
    End Function

    <DllImport("ncrypt.dll")>
    Private Shared Function NCryptCloseProtectionDescriptor(handle As IntPtr) As Integer
    End Function

    <DllImport("ncrypt.dll")>
    Private Shared Function NCryptProtectSecret(
        handle As IntPtr,
        flags As UInteger,
        data As Byte(),
        length As UInteger,
        allocator As IntPtr,
        window As IntPtr,
        ByRef output As IntPtr,
        ByRef outputLength As UInteger) As Integer
    End Function

    <DllImport("ncrypt.dll")>
    Private Shared Function NCryptUnprotectSecret(
        descriptor As IntPtr,
        flags As UInteger,
        data As Byte(),
        length As UInteger,
        allocator As IntPtr,
        window As IntPtr,
        ByRef output As IntPtr,
        ByRef outputLength As UInteger) As Integer
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function LocalFree(memory As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Any nonzero status becomes an exception showing the code as eight hex digits, so code 5
    ''' reads 0x00000005.
    ''' </summary>
    Private Shared Sub Check(code As Integer)
        If code <> 0 Then
            Throw New CryptographicException(
                "Windows vault protection failed (0x" & code.ToString("X8") &
                "). Check the Windows account, domain connectivity and authorized security group.")
        End If
    End Sub

    Public Shared Function ProtectionRule(Optional groupSid As String = Nothing) As String
        ' An explicit argument wins even when blank, because only Nothing falls back to the
        ' environment variable; a missing variable becomes an empty string before trimming.
        Dim sid = If(If(groupSid, Environment.GetEnvironmentVariable("TALRENO_PERSONNEL_VAULT_GROUP_SID")), "").Trim()
        ' Without a configured group, only the current local user can unlock.
        If sid = "" Then Return "LOCAL=user"
        ' Malformed SID text makes this constructor throw before the group checks run.
        Dim security = New SecurityIdentifier(sid)
        ' Rejects SIDs that have no account domain, such as built-in well-known ones.
        If Not security.IsAccountSid() OrElse security.AccountDomainSid Is Nothing Then
            Throw New ArgumentException("Provide the SID of a dedicated authorized Active Directory security group.")
        End If
        ' Emits the parsed SID's canonical string rather than the raw input.
        Return "SID=" & security.Value
    End Function

    ''' <summary>
    ''' Protects key under the rule ProtectionRule(groupSid) gives; only an account the rule admits
    ''' can unwrap the result.
    ''' </summary>
    Public Shared Function Wrap(key As Byte(), groupSid As String) As Byte()
        Dim descriptor = IntPtr.Zero, output = IntPtr.Zero, length As UInteger
        Check(NCryptCreateProtectionDescriptor(ProtectionRule(groupSid), 0, descriptor))
        Try
            Check(NCryptProtectSecret(descriptor, Silent, key, CUInt(key.Length), IntPtr.Zero, IntPtr.Zero, output, length))
            Return TakeOutput(output, length)
        Finally
            NCryptCloseProtectionDescriptor(descriptor)
        End Try
    End Function

    ''' <summary>The wrapped blob names its own rule, so no descriptor is passed in.</summary>
    Public Shared Function Unwrap(wrapped As Byte()) As Byte()
        Dim output = IntPtr.Zero, length As UInteger
        Check(NCryptUnprotectSecret(IntPtr.Zero, Silent, wrapped, CUInt(wrapped.Length), IntPtr.Zero, IntPtr.Zero, output, length))
        Return TakeOutput(output, length)
    End Function

    ''' <summary>Copies the buffer Windows allocated, clears it and hands it back with LocalFree.</summary>
    Private Shared Function TakeOutput(memory As IntPtr, length As UInteger) As Byte()
        Try
            Dim result(CInt(length) - 1) As Byte
            Marshal.Copy(memory, result, 0, result.Length)
            Marshal.Copy(New Byte(result.Length - 1) {}, 0, memory, result.Length)
            Return result
        Finally
            LocalFree(memory)
        End Try
    End Function
End Class
