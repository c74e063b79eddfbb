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
End Class
