Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Digests
Imports Org.BouncyCastle.Crypto.Encodings
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

' .NET Framework 4.8 (and Mono) lacks these newer framework members. The classes below stand in
' the BelvoRix namespace in front of System.Security.Cryptography's, with only the members the
' code calls, and do the same work through the net48 classes; AES-GCM runs on BouncyCastle. The
' bytes they produce (PBKDF2 output, GCM cipher text and 16-byte tag, hashes) are the same.

Friend NotInheritable Class CryptographicOperations
    Private Sub New()
    End Sub

    Public Shared Sub ZeroMemory(buffer As Byte())
        If buffer IsNot Nothing Then Array.Clear(buffer, 0, buffer.Length)
    End Sub

    ''' <summary>Compares every byte whatever the first difference, so the time taken does not tell where it lies.</summary>
    Public Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
        If left.Length <> right.Length Then Return False
        Dim difference = 0
        For i = 0 To left.Length - 1
            difference = difference Or (CInt(left(i)) Xor right(i))
        Next
        Return difference = 0
    End Function
End Class

Friend NotInheritable Class RandomNumberGenerator
    Private Sub New()
    End Sub

    Public Shared Sub Fill(data As Byte())
        Using source = System.Security.Cryptography.RandomNumberGenerator.Create()
            source.GetBytes(data)
        End Using
    End Sub

    Public Shared Function GetBytes(count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Fill(data)
        Return data
    End Function

    ''' <summary>A uniform value from fromInclusive up to toExclusive, by rejection of the biased top range.</summary>
    Public Shared Function GetInt32(fromInclusive As Integer, toExclusive As Integer) As Integer
        Dim range = CUInt(toExclusive - fromInclusive)
        Dim limit = UInteger.MaxValue - (UInteger.MaxValue Mod range)
        Dim value As UInteger
        Do
            value = BitConverter.ToUInt32(GetBytes(4), 0)
        Loop While value >= limit
        Return fromInclusive + CInt(value Mod range)
    End Function
End Class

Friend NotInheritable Class Rfc2898DeriveBytes
    Private Sub New()
    End Sub

    Public Shared Function Pbkdf2(password As String, salt As Byte(), iterations As Integer, hash As HashAlgorithmName, length As Integer) As Byte()
        Using derive As New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt, iterations, hash)
            Return derive.GetBytes(length)
        End Using
    End Function
End Class

Friend NotInheritable Class SHA256
    Private Sub New()
    End Sub

    Public Shared Function HashData(data As Byte()) As Byte()
        Using h = System.Security.Cryptography.SHA256.Create()
            Return h.ComputeHash(data)
        End Using
    End Function

    Public Shared Function HashData(data As Stream) As Byte()
        Using h = System.Security.Cryptography.SHA256.Create()
            Return h.ComputeHash(data)
        End Using
    End Function
End Class

Friend NotInheritable Class HMACSHA256
    Private Sub New()
    End Sub

    Public Shared Function HashData(key As Byte(), data As Byte()) As Byte()
        Using h As New System.Security.Cryptography.HMACSHA256(key)
            Return h.ComputeHash(data)
        End Using
    End Function
End Class

''' <summary>AES-GCM with a separate tag, as System.Security.Cryptography.AesGcm lays it out.</summary>
Friend NotInheritable Class AesGcm
    Implements IDisposable

    Private ReadOnly key As Byte()
    Private ReadOnly tagBytes As Integer

    Public Sub New(key As Byte(), tagSizeInBytes As Integer)
        Me.key = CType(key.Clone(), Byte())
        tagBytes = tagSizeInBytes
    End Sub

    Public Sub Encrypt(nonce As Byte(), plaintext As Byte(), ciphertext As Byte(), tag As Byte(), Optional associatedData As Byte() = Nothing)
        Dim output = Run(True, nonce, plaintext, associatedData)
        Buffer.BlockCopy(output, 0, ciphertext, 0, plaintext.Length)
        Buffer.BlockCopy(output, plaintext.Length, tag, 0, tagBytes)
    End Sub

    Public Sub Decrypt(nonce As Byte(), ciphertext As Byte(), tag As Byte(), plaintext As Byte(), Optional associatedData As Byte() = Nothing)
        Dim input(ciphertext.Length + tag.Length - 1) As Byte
        Buffer.BlockCopy(ciphertext, 0, input, 0, ciphertext.Length)
        Buffer.BlockCopy(tag, 0, input, ciphertext.Length, tag.Length)
        Dim output As Byte()
        Try
            output = Run(False, nonce, input, associatedData)
        Catch ex As InvalidCipherTextException
            Throw New CryptographicException("The computed authentication tag did not match the input authentication tag.", ex)
        End Try
        Buffer.BlockCopy(output, 0, plaintext, 0, output.Length)
    End Sub

    Private Function Run(encrypt As Boolean, nonce As Byte(), input As Byte(), associatedData As Byte()) As Byte()
        Dim cipher As New GcmBlockCipher(New AesEngine())
        cipher.Init(encrypt, New AeadParameters(New KeyParameter(key), tagBytes * 8, nonce, associatedData))
        Dim output(cipher.GetOutputSize(input.Length) - 1) As Byte
        Dim written = cipher.ProcessBytes(input, 0, input.Length, output, 0)
        cipher.DoFinal(output, written)
        Return output
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Array.Clear(key, 0, key.Length)
    End Sub
End Class

Friend Module NetCompatExtensions
    ''' <summary>
    ''' RSA with OAEP-SHA256. Where the framework's RSA refuses that padding (Mono), BouncyCastle
    ''' does the same OAEP (SHA-256, MGF1 SHA-256, empty label) with the key's own parameters.
    ''' </summary>
    <Extension>
    Public Function EncryptOaepSha256(rsa As RSA, data As Byte()) As Byte()
        Try
            Return rsa.Encrypt(data, RSAEncryptionPadding.OaepSHA256)
        Catch ex As CryptographicException
            Return Oaep(True, DotNetUtilities.GetRsaPublicKey(rsa.ExportParameters(False)), data)
        End Try
    End Function

    <Extension>
    Public Function DecryptOaepSha256(rsa As RSA, data As Byte()) As Byte()
        Try
            Return rsa.Decrypt(data, RSAEncryptionPadding.OaepSHA256)
        Catch ex As CryptographicException
            Return Oaep(False, DotNetUtilities.GetRsaKeyPair(rsa.ExportParameters(True)).Private, data)
        End Try
    End Function

    Private Function Oaep(encrypt As Boolean, key As ICipherParameters, data As Byte()) As Byte()
        Dim cipher As New OaepEncoding(New RsaEngine(), New Sha256Digest(), New Sha256Digest(), Nothing)
        cipher.Init(encrypt, key)
        Try
            Return cipher.ProcessBlock(data, 0, data.Length)
        Catch ex As InvalidCipherTextException
            Throw New CryptographicException(ex.Message, ex)
        End Try
    End Function

    <Extension>
    Public Function Contains(text As String, value As String, comparison As StringComparison) As Boolean
        Return text.IndexOf(value, comparison) >= 0
    End Function

    ''' <summary>Reads exactly count bytes or throws EndOfStreamException.</summary>
    <Extension>
    Public Sub ReadExactly(stream As Stream, buffer As Byte(), offset As Integer, count As Integer)
        While count > 0
            Dim read = stream.Read(buffer, offset, count)
            If read = 0 Then Throw New EndOfStreamException()
            offset += read : count -= read
        End While
    End Sub
End Module
