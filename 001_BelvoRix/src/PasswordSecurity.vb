Imports System.Security.Cryptography

''' <summary>
''' Hashes passwords with PBKDF2-SHA256, a random 16-byte salt and WorkFactor iterations, and stores
''' the salt and the 32-byte hash as Base64. Verify derives the hash again with the stored salt and
''' compares the two.
''' </summary>
Public NotInheritable Class PasswordSecurity
	Private Const WorkFactor As Integer = 310000

	Public Shared Function Create(password As String) As (Salt As String, Hash As String)
		If String.IsNullOrWhiteSpace(password) OrElse password.Length < 12 Then
			Throw New ArgumentException("Password must contain at least 12 characters.")
		End If
		Dim salt = RandomNumberGenerator.GetBytes(16), hash = Rfc2898DeriveBytes.Pbkdf2(password, salt, WorkFactor, HashAlgorithmName.SHA256, 32)
		Return (Convert.ToBase64String(salt), Convert.ToBase64String(hash))
	End Function

	Public Shared Function Verify(password As String, salt As String, hash As String) As Boolean
		Try
			Dim expected = Convert.FromBase64String(hash)
			' The derived hash is always 32 bytes, and malformed Base64 is caught and
			' returned as a failed match.
			Dim actual = Rfc2898DeriveBytes.Pbkdf2(password, Convert.FromBase64String(salt), WorkFactor, HashAlgorithmName.SHA256, 32)
			Return CryptographicOperations.FixedTimeEquals(expected, actual)
		Catch
			Return False
		End Try
	End Function
End Class
