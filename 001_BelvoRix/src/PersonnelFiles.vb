Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Local client-encrypted personnel document vault. Files are stored by random
''' identifier on IT-controlled media and never contain human-readable names or
''' covered personnel/medical information in their filenames.
''' </summary>
Public NotInheritable Class PersonnelFiles
    ''' <summary>
    ''' Upper bound on a plaintext upload: 10 × 1024 × 1024 = 10,485,760 bytes. Code that reads
    ''' envelopes or stored files allows MaxBytes + 4096. The extra room holds the envelope header,
    ''' wrapped key, nonce and tag on top of a maximum-size document.
    ''' </summary>
    Public Const MaxBytes As Integer = 10 * 1024 * 1024
    ''' <summary>
    ''' Current data key, loaded by TryAutomaticVault. Seal always encrypts with it, and Unseal uses
    ''' it for version 3 envelopes. The whole process shares it, and LockVault clears it.
    ''' </summary>
    Private Shared vaultKey As Byte()
    ''' <summary>
    ''' Older data key, used only to open version 2 envelopes. It comes from the older
    ''' Windows-wrapped key file, from UnlockVault, or from the passphrase recovery step in
    ''' TryAutomaticVault.
    ''' </summary>
    Private Shared legacyVaultKey As Byte()
    ''' <summary>
    ''' Last failure text from TryAutomaticVault. ProtectionStatus shows it while vaultKey is
    ''' Nothing, and each new attempt resets it to empty.
    ''' </summary>
    Private Shared automaticProblem As String = ""
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Key file names inside the vault folder: the 64-byte salt-and-verifier file for the
    ''' passphrase vault, the current Windows-wrapped key, and the older Windows-wrapped key that
    ''' supplies legacyVaultKey.
    ''' </summary>
    Private Const KeyInfoName As String = "vault-key-info-v2.bin", AutoKeyName As String = "vault-windows-key-v4.bin", LegacyAutoKeyName As String = "vault-windows-key-v3.bin"
    ''' <summary>
    ''' Id of the session that loaded vaultKey. DemandKey rejects any other session, and zero means
    ''' no key is loaded.
    ''' </summary>
    Private Shared keySession As Long
    ''' <summary>
    ''' Upload compares the lower-cased extension against this list, so "Report.PDF" passes as
    ''' ".pdf".
    ''' </summary>
    Public Shared ReadOnly Extensions() As String = {".pdf", ".docx", ".xlsx", ".txt", ".csv", ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff", ".pptx", ".log", ".json", ".xml"}
    ''' <summary>
    ''' Checks the permission only. Session currency and the feature switch are added by Demand and
    ''' DemandVaultAccess.
    ''' </summary>
    Public Shared Function Allowed(ByVal s As UserSession) As Boolean
        Return s IsNot Nothing AndAlso Access.Can(s, "PersonnelRecords")
    End Function
    ''' <summary>
    ''' Gate for every per-employee operation. The session must hold the personnel permission, still
    ''' be current in the store and have the feature switched on; then StoreTime must grant access
    ''' to this particular employee. It does not require the vault key, so callers add DemandKey
    ''' where they encrypt or decrypt.
    ''' </summary>
    Private Shared Sub Demand(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession, ByVal emp As Long)
        If Not Allowed(s) OrElse Not StoreAuth.SessionIsCurrent(c, s) OrElse Not FeatureSettings.Enabled(c, s, "PersonnelRecords") Then Throw New UnauthorizedAccessException("Personnel files require an active authorized HR, Command or administrator account.")
        StoreTime.AssertEmployeeAccess(c, s, emp)
    End Sub
    ''' <summary>
    ''' Resolves the vault folder on the shared drive and fails instead of creating it, so documents
    ''' never land in a new empty folder. VaultStatus reuses its exception message as status text.
    ''' </summary>
    Private Shared Function VaultPath() As String
        If Not NetworkSync.Enabled Then Throw New IO.IOException("Personnel documents require the shared network workspace.")
        Dim root As String = "P:\Timesheet Records", p As String = IO.Path.Combine(root, "Personnel Vault")
        If Not IO.Directory.Exists(p) Then Throw New IO.DirectoryNotFoundException("Personnel Vault folder unavailable. Reconnect the authorized shared workspace.")
        Return p
    End Function
    ''' <summary>
    ''' Finds the RSA certificate used for version 1 envelopes. It takes either the explicit
    ''' thumbprint from ConfigureCertificate or the thumbprint stored in the environment. The caller
    ''' owns the returned certificate and must dispose it.
    ''' </summary>
    Private Shared Function Certificate(Optional ByVal selectedThumbprint As String = Nothing) As X509Certificate2
        ' Removes spaces and ChrW(8206) characters before validation. A missing variable becomes
        ' an empty string through the concatenation and then fails the length check below.
        Dim thumbprint As String = (If(selectedThumbprint, Environment.GetEnvironmentVariable("TALRENO_PERSONNEL_CERT_THUMBPRINT")) & "").Replace(" ", "").Replace(ChrW(8206), "")
        ' A certificate thumbprint is a SHA-1 hash written as 40 hex digits, so anything else is
        ' rejected before the store is searched.
        If thumbprint.Length <> 40 OrElse thumbprint.Any(Function(ch) Not Uri.IsHexDigit(ch)) Then _
            Throw New InvalidOperationException("IT must configure TALRENO_PERSONNEL_CERT_THUMBPRINT with the authorized document-encryption certificate.")
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            ' validOnly is False, so the search skips date and chain validation. Dates are
            ' enforced in SealLegacy and ConfigureCertificate but not in UnsealLegacy, so existing
            ' version 1 envelopes stay readable after the certificate expires.
            Dim matches As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False)
            If matches.Count <> 1 Then Throw New InvalidOperationException("The configured personnel encryption certificate was not found.")
            Dim selected As X509Certificate2 = matches(0)
            ' The certificate is disposed before each rejection because it will never reach a
            ' caller who would dispose it.
            If Not selected.HasPrivateKey Then selected.Dispose() : Throw New UnauthorizedAccessException("This Windows account has no personnel decryption key.")
            Dim keyUsage As X509KeyUsageExtension = selected.Extensions.OfType(Of X509KeyUsageExtension)().FirstOrDefault()
            If keyUsage Is Nothing OrElse (keyUsage.KeyUsages And X509KeyUsageFlags.KeyEncipherment) = 0 Then selected.Dispose() : Throw New InvalidOperationException("Use a dedicated RSA key-encipherment certificate, not a code-signing certificate.")
            Return selected
        End Using
    End Function
    ''' <summary>
    ''' Builds AES-GCM associated data that binds an envelope to its employee, record id and
    ''' purpose. For employee 42's profile the string ends "|42|profile|details". Decrypting that
    ''' envelope under employee 43, or as "metadata", changes the associated data, and the tag check
    ''' fails. Envelopes therefore cannot be swapped between rows or kinds.
    ''' </summary>
    Private Shared Function Aad(ByVal emp As Long, ByVal id As String, ByVal kind As String) As Byte()
        Return Encoding.UTF8.GetBytes($"TALRENO-PERSONNEL-V1|{emp}|{id}|{kind}")
    End Function
    ''' <summary>
    ''' Writes a version 1 envelope. A fresh 32-byte AES key encrypts the data with AES-GCM, and the
    ''' certificate's RSA public key wraps that AES key with OAEP-SHA256. Layout: Int32 1, Int32
    ''' wrapped length, wrapped key, 12-byte nonce, 16-byte tag, ciphertext. Only
    ''' ConfigureCertificate calls it, for its round-trip test.
    ''' </summary>
    Private Shared Function SealLegacy(ByVal cert As X509Certificate2, ByVal plain() As Byte, ByVal context() As Byte) As Byte()
        If Date.Now < cert.NotBefore OrElse Date.Now > cert.NotAfter Then Throw New InvalidOperationException("Personnel certificate expired or not yet valid. Contact IT.")
        Dim aesKey() As Byte = RandomNumberGenerator.GetBytes(32)
        Try
            Using rsa As RSA = cert.GetRSAPublicKey()
                If rsa Is Nothing OrElse rsa.KeySize < 2048 Then Throw New InvalidOperationException("RSA 2048-bit or stronger is required.")
                Dim wrapped As Byte() = rsa.EncryptOaepSha256(aesKey)
                ' VB array bounds are inclusive, so nonce(11) is 12 bytes, tag(15) is 16 bytes,
                ' and cipher matches the plaintext length.
                Dim nonce(11) As Byte, tag(15) As Byte, cipher(plain.Length - 1) As Byte
                RandomNumberGenerator.Fill(nonce)
                Using aes As New AesGcm(aesKey, 16) : aes.Encrypt(nonce, plain, cipher, tag, context) : End Using
                Using ms As New IO.MemoryStream(), bw As New IO.BinaryWriter(ms)
                    ' BinaryWriter writes the Integer literal 1 as four little-endian bytes, which
                    ' the readers compare with BitConverter.ToInt32.
                    bw.Write(1) : bw.Write(wrapped.Length) : bw.Write(wrapped) : bw.Write(nonce) : bw.Write(tag) : bw.Write(cipher) : bw.Flush() : Return ms.ToArray()
                End Using
            End Using
        Finally
            CryptographicOperations.ZeroMemory(aesKey)
        End Try
    End Function
    ''' <summary>
    ''' Reverses SealLegacy with the certificate's private key. A wrong key or altered data makes
    ''' RSA decryption or the GCM tag check throw, so no partial plaintext is returned.
    ''' </summary>
    Private Shared Function UnsealLegacy(ByVal cert As X509Certificate2, ByVal blob() As Byte, ByVal context() As Byte) As Byte()
        If blob.Length < 33 OrElse blob.Length > MaxBytes + 4096 Then Throw New IO.InvalidDataException("Invalid personnel document envelope.")
        Using ms As New IO.MemoryStream(blob, False), br As New IO.BinaryReader(ms)
            If br.ReadInt32() <> 1 Then Throw New IO.InvalidDataException("Unsupported document format.")
            Dim wrappedLength As Integer = br.ReadInt32()
            ' OAEP output equals the RSA modulus size, so 256 to 1024 bytes covers 2048- to
            ' 8192-bit keys. The remaining bytes must also hold the 12-byte nonce and 16-byte tag.
            ' For a 2048-bit key the shortest accepted blob is 4 + 4 + 256 + 28 = 292 bytes.
            If wrappedLength < 256 OrElse wrappedLength > 1024 OrElse ms.Length - ms.Position < wrappedLength + 28 Then Throw New IO.InvalidDataException("Invalid personnel document envelope.")
            ' Everything after the tag is ciphertext, so the plaintext length is derived rather
            ' than stored.
            Dim wrapped() As Byte = br.ReadBytes(wrappedLength), nonce() As Byte = br.ReadBytes(12), tag() As Byte = br.ReadBytes(16), cipher() As Byte = br.ReadBytes(CInt(ms.Length - ms.Position))
            Using rsa As RSA = cert.GetRSAPrivateKey()
                If rsa Is Nothing Then Throw New UnauthorizedAccessException("Personnel decryption key is unavailable.")
                Dim aesKey() As Byte = rsa.DecryptOaepSha256(wrapped)
                Try
                    Dim plain(cipher.Length - 1) As Byte
                    Using aes As New AesGcm(aesKey, 16) : aes.Decrypt(nonce, cipher, tag, plain, context) : End Using
                    Return plain
                Finally
                    CryptographicOperations.ZeroMemory(aesKey)
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Builds the vault path directly. Returns False when the shared workspace is off, where
    ''' VaultPath would throw.
    ''' </summary>
    Public Shared Function AutomaticVaultExists() As Boolean
        Return NetworkSync.Enabled AndAlso IO.File.Exists(IO.Path.Combine("P:\Timesheet Records", "Personnel Vault", AutoKeyName))
    End Function
    Public Shared Function PassphraseVaultExists() As Boolean
        Return NetworkSync.Enabled AndAlso IO.File.Exists(IO.Path.Combine("P:\Timesheet Records", "Personnel Vault", KeyInfoName))
    End Function
    ''' <summary>
    ''' Vault-wide counterpart of Demand, with no per-employee check, used by the key-management
    ''' calls.
    ''' </summary>
    Private Shared Sub DemandVaultAccess(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession)
        If Not Allowed(s) OrElse Not StoreAuth.SessionIsCurrent(c, s) OrElse Not FeatureSettings.Enabled(c, s, "PersonnelRecords") Then Throw New UnauthorizedAccessException("Personnel access required.")
        If Not NetworkSync.Enabled Then Throw New IO.IOException("Connect to the shared P: drive workspace first.")
    End Sub
    ''' <summary>
    ''' Reads the whole wrapped key file and hands it to WindowsVaultKey.Unwrap. An empty file, or
    ''' one over 64 KB, is rejected before unwrapping.
    ''' </summary>
    Private Shared Function ReadAutomaticKey(ByVal pathName As String) As Byte()
        Using fs As New IO.FileStream(pathName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            If fs.Length < 1 OrElse fs.Length > 65536 Then Throw New IO.InvalidDataException("Windows vault key is invalid. Restore its backup.")
            Dim wrapped(CInt(fs.Length - 1)) As Byte : fs.ReadExactly(wrapped, 0, wrapped.Length)
            Return WindowsVaultKey.Unwrap(wrapped)
        End Using
    End Function
    ''' <summary>
    ''' Wraps the key, unwraps it again and compares in constant time before touching disk, so a key
    ''' that could not be recovered is never written. The bytes go to a uniquely named temporary
    ''' file, are flushed to disk, then moved into place. Readers therefore see either the old file
    ''' or the complete new one.
    ''' </summary>
    Private Shared Sub WriteAutomaticKey(ByVal folder As String, ByVal key() As Byte, ByVal groupSid As String, ByVal replaceExisting As Boolean, Optional ByVal keyFile As String = AutoKeyName)
        Dim wrapped() As Byte = WindowsVaultKey.Wrap(key, groupSid), validation() As Byte = WindowsVaultKey.Unwrap(wrapped)
        Try
            If Not CryptographicOperations.FixedTimeEquals(validation, key) Then Throw New CryptographicException("Windows key validation failed.")
        Finally
            CryptographicOperations.ZeroMemory(validation)
        End Try
        Dim target As String = IO.Path.Combine(folder, keyFile), temporary As String = IO.Path.Combine(folder, "vault-key-" & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            Using fs As New IO.FileStream(temporary, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                fs.Write(wrapped, 0, wrapped.Length) : fs.Flush(True)
            End Using
            ' With replaceExisting, File.Replace swaps in the new file and keeps the previous one
            ' under a random backup name. Otherwise File.Move throws if the target exists, so a
            ' key file another workstation just created is never overwritten.
            If replaceExisting AndAlso IO.File.Exists(target) Then IO.File.Replace(temporary, target, IO.Path.Combine(folder, "vault-windows-key-backup-" & Guid.NewGuid().ToString("N") & ".bin")) Else IO.File.Move(temporary, target)
        Finally
            ' Deletes the temporary file if the move or replace did not consume it, for example
            ' after a failed write.
            If IO.File.Exists(temporary) Then IO.File.Delete(temporary)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the data key for this session, creating it on first use by an administrator. Errors
    ''' never escape: any failure locks the vault and stores the message for ProtectionStatus.
    ''' Returns whether the key is loaded; ProtectionStatus tells why when it is not.
    ''' </summary>
    Public Shared Function TryAutomaticVault(ByVal s As UserSession) As Boolean
        ' A repeat call for the same session returns at once. A different session forces a reload,
        ' because DemandKey requires keySession to match.
        If vaultKey IsNot Nothing AndAlso keySession = s.Id Then Return True
        ' Locking first means a failed attempt leaves no key from an earlier session behind.
        LockVault() : automaticProblem = "" : Dim candidate() As Byte = Nothing
        Try
            Using sc = Database.OpenScope()
                Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : DemandVaultAccess(c, s)
                Dim folder As String = IO.Path.Combine("P:\Timesheet Records", "Personnel Vault"), automaticPath As String = IO.Path.Combine(folder, AutoKeyName)
                ' BEGIN IMMEDIATE takes the database write lock, so only one workstation at a time
                ' runs the check-and-create below. This keeps two workstations from each creating
                ' a different key.
                Database.Execute(c, "BEGIN IMMEDIATE")
                Try
                    If IO.File.Exists(automaticPath) Then
                        candidate = ReadAutomaticKey(automaticPath)
                    Else
                        ' Only administrators may create the key. Other roles get an error until
                        ' the key file exists.
                        If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException("An administrator must open Personnel on this workspace first.")
                        ' Any stored envelope whose first four bytes read 3 was sealed with a
                        ' current-generation key. If such rows exist while the key file is absent,
                        ' the key was lost. A new key would leave those rows unreadable, so
                        ' initialization stops and asks for the backup.
                        For Each query In {"SELECT Payload AS Envelope FROM PersonnelProtectedProfiles",
                           "SELECT Metadata AS Envelope FROM PersonnelDocuments", "SELECT Envelope FROM OnboardingCredentials"}
                            For Each row As DataRow In Database.Table(c, query).Rows
                                Dim bytes() As Byte = CType(row("Envelope"), Byte())
                                If bytes.Length >= 4 AndAlso BitConverter.ToInt32(bytes, 0) = 3 Then Throw New CryptographicException("Current personnel key is missing. Restore its backup.")
                            Next
                        Next
                        IO.Directory.CreateDirectory(folder)
                        ' Applies the same check to encrypted document files on disk. Files
                        ' shorter than four bytes are skipped.
                        For Each document In IO.Directory.EnumerateFiles(folder, "*.talreno-document")
                            Using fs As New IO.FileStream(document, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                                Dim prefix(3) As Byte
                                If fs.Length >= 4 Then
                                    fs.ReadExactly(prefix, 0, 4)
                                    If BitConverter.ToInt32(prefix, 0) = 3 Then Throw New CryptographicException("Current document key is missing. Restore its backup.")
                                End If
                            End Using
                        Next
                        candidate = RandomNumberGenerator.GetBytes(32)
                        ' With replaceExisting False, the move fails if another process created
                        ' the key file in the meantime.
                        WriteAutomaticKey(folder, candidate, Nothing, False)
                        ' The audit entry is written inside the transaction, so it rolls back
                        ' together with a failed initialization.
                        Database.Audit(c, s.Id, "PersonnelVaultInitialized", "Settings", "PersonnelVault", "Independent current-generation Windows key initialized; prior data retained")
                    End If
                    Database.Execute(c, "COMMIT")
                Catch
                    Database.Execute(c, "ROLLBACK") : Throw
                End Try
                ' candidate is wiped in the Finally below, so the shared key must be a copy. The
                ' session id is recorded only after COMMIT succeeds.
                vaultKey = CType(candidate.Clone(), Byte()) : keySession = s.Id
                ' The older Windows-wrapped key is optional. If its file is unreadable or access
                ' is refused, legacyVaultKey stays empty. Version 2 envelopes are then shown as
                ' unavailable instead of failing the whole load.
                Dim legacyPath As String = IO.Path.Combine(folder, LegacyAutoKeyName)
                Try
                    If IO.File.Exists(legacyPath) Then legacyVaultKey = ReadAutomaticKey(legacyPath)
                Catch ex As CryptographicException
                    legacyVaultKey = Nothing
                Catch ex As IO.IOException
                    legacyVaultKey = Nothing
                Catch ex As UnauthorizedAccessException
                    legacyVaultKey = Nothing
                End Try
                ' The recovery passphrase is read once and removed from this process's environment
                ' at once, whether or not it is used.
                Dim legacyPassword As String = Environment.GetEnvironmentVariable("TALRENO_PERSONNEL_LEGACY_RECOVERY")
                Environment.SetEnvironmentVariable("TALRENO_PERSONNEL_LEGACY_RECOVERY", Nothing, EnvironmentVariableTarget.Process)
                ' Passphrase recovery runs only when all of these hold: no older key was loaded,
                ' the user is an administrator, the key-info file exists, and a passphrase was
                ' supplied.
                If legacyVaultKey Is Nothing AndAlso s.Role = "Administrator" AndAlso PassphraseVaultExists() AndAlso Not String.IsNullOrEmpty(legacyPassword) Then
                    Try
                        legacyVaultKey = ReadLegacyKey(IO.Path.Combine(folder, KeyInfoName), legacyPassword)
                        ' Saves the recovered key as the older Windows-wrapped file so later
                        ' sessions load it without the passphrase. An existing file is left alone.
                        If Not IO.File.Exists(legacyPath) Then WriteAutomaticKey(folder, legacyVaultKey, Nothing, False, LegacyAutoKeyName)
                        Database.Audit(c, s.Id, "PersonnelLegacyKeyRecovered", "Settings", "PersonnelVault", "Original key verified; prior data retained")
                    Catch
                        Database.Audit(c, s.Id, "PersonnelLegacyRecoveryPending", "Settings", "PersonnelVault", "Legacy key recovery could not be persisted; original files retained")
                    End Try
                End If
            End Using
        Catch ex As Exception
            ' Any failure, authorization included, leaves the vault locked with a readable reason.
            LockVault() : automaticProblem = "Shared personnel storage unavailable: " & ex.Message
        Finally
            If candidate IsNot Nothing Then CryptographicOperations.ZeroMemory(candidate)
        End Try
        Return vaultKey IsNot Nothing
    End Function
    ''' <summary>
    ''' Checks a passphrase against the 64-byte key-info file: a 32-byte salt, then a 32-byte
    ''' verifier. PBKDF2-SHA256 with 600,000 iterations derives a 32-byte key. An HMAC of a fixed
    ''' label under that key must equal the stored verifier. The key itself is never stored.
    ''' </summary>
    Private Shared Function ReadLegacyKey(ByVal pathName As String, ByVal password As String) As Byte()
        Dim salt(31) As Byte, expected(31) As Byte
        Using fs As New IO.FileStream(pathName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            If fs.Length <> 64 Then Throw New IO.InvalidDataException("Original key information is invalid. Contact IT.")
            fs.ReadExactly(salt, 0, 32) : fs.ReadExactly(expected, 0, 32)
        End Using
        Dim key() As Byte = Rfc2898DeriveBytes.Pbkdf2(password, salt, 600000, HashAlgorithmName.SHA256, 32)
        Dim verifier() As Byte = HMACSHA256.HashData(key, Encoding.UTF8.GetBytes("TALRENO personnel vault verification v2"))
        ' A wrong passphrase wipes the derived key before throwing, so nothing is returned.
        If Not CryptographicOperations.FixedTimeEquals(expected, verifier) Then CryptographicOperations.ZeroMemory(key) : Throw New UnauthorizedAccessException("Original vault key could not be verified. No existing data was changed.")
        Return key
    End Function
    ''' <summary>
    ''' Rewraps the already-loaded data key for the given group SID and replaces the key file,
    ''' keeping a backup of the old file. The data key bytes stay the same, so every existing
    ''' envelope remains readable.
    ''' </summary>
    Public Shared Sub EnableAutomaticVault(ByVal s As UserSession, ByVal groupSid As String)
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : DemandVaultAccess(c, s)
            If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException("Administrator permission required.")
            ' DemandKey means the administrator must already have loaded the key in this session.
            DemandKey(s) : WriteAutomaticKey(VaultPath(), vaultKey, groupSid, True)
            Database.Audit(c, s.Id, "PersonnelVaultWindowsAccess", "Settings", "PersonnelVault", "Windows key wrapping updated; data encryption key unchanged")
        End Using
    End Sub
    ''' <summary>
    ''' Wipes both keys in place before dropping the references, so the bytes do not linger in
    ''' memory.
    ''' </summary>
    Public Shared Sub LockVault()
        If vaultKey IsNot Nothing Then CryptographicOperations.ZeroMemory(vaultKey)
        If legacyVaultKey IsNot Nothing Then CryptographicOperations.ZeroMemory(legacyVaultKey)
        vaultKey = Nothing : legacyVaultKey = Nothing : keySession = 0
    End Sub
    ''' <summary>
    ''' Empty string means the vault key is loaded, and LoadRecord decrypts only in that case.
    ''' Otherwise it returns the last TryAutomaticVault failure or a generic message.
    ''' </summary>
    Public Shared Function ProtectionStatus() As String
        Return If(vaultKey Is Nothing, If(automaticProblem <> "", automaticProblem, "Protected records are temporarily unavailable. Contact IT if this persists."), "")
    End Function
    Public Shared Function VaultInitialized() As Boolean
        Return AutomaticVaultExists() OrElse PassphraseVaultExists()
    End Function
    ''' <summary>
    ''' Derives a key from a passphrase of at least 20 characters and stores it as legacyVaultKey,
    ''' which opens version 2 envelopes. DemandKey runs before the key file is read, so the current
    ''' vault key must already be loaded for this session. With initialize it writes a new salt and
    ''' verifier; otherwise it checks the passphrase against the stored pair.
    ''' </summary>
    Public Shared Sub UnlockVault(ByVal s As UserSession, ByVal password As String, ByVal initialize As Boolean)
        If password Is Nothing OrElse password.Length < 20 Then Throw New ArgumentException("Enter the vault passphrase (minimum 20 characters).")
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection
            If Not Allowed(s) OrElse Not StoreAuth.SessionIsCurrent(c, s) OrElse Not FeatureSettings.Enabled(c, s, "PersonnelRecords") Then Throw New UnauthorizedAccessException("Personnel access required.")
            If Not NetworkSync.Enabled Then Throw New IO.IOException("Connect to the shared P: drive workspace first.")
            Dim folder As String = IO.Path.Combine("P:\Timesheet Records", "Personnel Vault")
            If initialize Then
                If s.Role <> "Administrator" Then Throw New UnauthorizedAccessException("Administrator permission required.")
                IO.Directory.CreateDirectory(folder)
            End If
            DemandKey(s)
            Dim p As String = IO.Path.Combine(VaultPath(), KeyInfoName), salt() As Byte, expectedVerifier() As Byte = Nothing
            If initialize Then
                If IO.File.Exists(p) OrElse AutomaticVaultExists() Then Throw New IO.IOException("Vault already initialized. Unlock it instead.")
                ' Refuses to create passphrase key info if any stored envelope starts with version
                ' 2. Those were sealed under an earlier passphrase-derived key that a new random
                ' salt could not reproduce.
                For Each query In {"SELECT Payload AS Envelope FROM PersonnelProtectedProfiles",
                           "SELECT Metadata AS Envelope FROM PersonnelDocuments", "SELECT Envelope FROM OnboardingCredentials"}
                    For Each row As DataRow In Database.Table(c, query).Rows
                        Dim bytes() As Byte = CType(row("Envelope"), Byte())
                        If bytes.Length >= 4 AndAlso BitConverter.ToInt32(bytes, 0) = 2 Then Throw New IO.IOException("Existing vault key information is missing. Restore it from backup; do not initialize a new key.")
                    Next
                Next
                salt = RandomNumberGenerator.GetBytes(32)
            Else
                Using fs As New IO.FileStream(p, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    ' The key-info file must be exactly 64 bytes: 32 of salt, then 32 of verifier.
                    If fs.Length <> 64 Then Throw New IO.InvalidDataException("Vault key information is invalid. Restore the original backup.")
                    salt = New Byte(31) {} : fs.ReadExactly(salt, 0, 32) : expectedVerifier = New Byte(31) {} : fs.ReadExactly(expectedVerifier, 0, 32)
                End Using
            End If
            Dim key() As Byte = Rfc2898DeriveBytes.Pbkdf2(password, salt, 600000, HashAlgorithmName.SHA256, 32)
            Try
                Dim verifier() As Byte = HMACSHA256.HashData(key, Encoding.UTF8.GetBytes("TALRENO personnel vault verification v2"))
                If initialize Then
                    ' CreateNew fails if the file appeared after the existence check, so an
                    ' existing salt is never overwritten.
                    Using fs As New IO.FileStream(p, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                        fs.Write(salt, 0, salt.Length) : fs.Write(verifier, 0, verifier.Length) : fs.Flush(True)
                    End Using
                Else
                    If Not CryptographicOperations.FixedTimeEquals(expectedVerifier, verifier) Then Throw New UnauthorizedAccessException("Incorrect vault passphrase.")
                End If
                Database.Audit(c, s.Id, If(initialize, "PersonnelVaultInitialized", "PersonnelVaultUnlocked"), "Settings", "PersonnelVault", "Application vault access")
                ' The previous older key is wiped before replacement. The stored copy is a clone
                ' because key is wiped in the Finally.
                If legacyVaultKey IsNot Nothing Then CryptographicOperations.ZeroMemory(legacyVaultKey)
                legacyVaultKey = CType(key.Clone(), Byte())
            Finally
                CryptographicOperations.ZeroMemory(key)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' A key loaded by another session is refused, so each session must have gone through
    ''' TryAutomaticVault itself.
    ''' </summary>
    Private Shared Sub DemandKey(ByVal s As UserSession)
        If vaultKey Is Nothing OrElse keySession <> s.Id Then Throw New UnauthorizedAccessException("Unlock the personnel vault first.")
    End Sub
    ''' <summary>
    ''' Writes a version 3 envelope with the current key: Int32 3, 12-byte random nonce, 16-byte
    ''' tag, ciphertext. A 100-byte plaintext gives 4 + 12 + 16 + 100 = 132 bytes. A fresh nonce is
    ''' drawn on every call, so re-sealing the same data does not reuse a nonce.
    ''' </summary>
    Private Shared Function Seal(ByVal plain() As Byte, ByVal context() As Byte) As Byte()
        If vaultKey Is Nothing Then Throw New UnauthorizedAccessException("Vault locked.")
        Dim nonce(11) As Byte, tag(15) As Byte, cipher(plain.Length - 1) As Byte
        RandomNumberGenerator.Fill(nonce)
        Using aes As New AesGcm(vaultKey, 16) : aes.Encrypt(nonce, plain, cipher, tag, context) : End Using
        Using ms As New IO.MemoryStream(), bw As New IO.BinaryWriter(ms)
            bw.Write(3) : bw.Write(nonce) : bw.Write(tag) : bw.Write(cipher) : bw.Flush() : Return ms.ToArray()
        End Using
    End Function
    ''' <summary>
    ''' Dispatches on the first four bytes: version 1 goes to the certificate path, version 2 uses
    ''' legacyVaultKey, and version 3 uses vaultKey. It demands vaultKey even for versions 1 and 2.
    ''' A wrong key, altered bytes or wrong associated data make AES-GCM throw instead of returning
    ''' data.
    ''' </summary>
    Private Shared Function Unseal(ByVal blob() As Byte, ByVal context() As Byte) As Byte()
        If vaultKey Is Nothing Then Throw New UnauthorizedAccessException("Vault locked.")
        ' 32 bytes is the version 3 header alone, which an empty plaintext produces. The upper
        ' bound matches the MaxBytes-plus-4096 allowance used elsewhere.
        If blob.Length < 32 OrElse blob.Length > MaxBytes + 4096 Then Throw New IO.InvalidDataException("Invalid personnel envelope.")
        Dim version As Integer = BitConverter.ToInt32(blob, 0)
        If version = 1 Then
            Using cert As X509Certificate2 = Certificate()
                Return UnsealLegacy(cert, blob, context)
            End Using
        End If
        If version <> 2 AndAlso version <> 3 Then Throw New IO.InvalidDataException("Unsupported personnel envelope.")
        Dim key() As Byte = If(version = 2, legacyVaultKey, vaultKey)
        If key Is Nothing Then Throw New CryptographicException("Original document key is unavailable.")
        ' Versions 2 and 3 share a 32-byte header of version, nonce and tag. Plaintext and
        ' ciphertext are therefore both blob.Length − 32 bytes; the 132-byte example gives 100.
        Dim plain(blob.Length - 33) As Byte, nonce(11) As Byte, tag(15) As Byte, cipher(blob.Length - 33) As Byte
        Buffer.BlockCopy(blob, 4, nonce, 0, 12) : Buffer.BlockCopy(blob, 16, tag, 0, 16) : Buffer.BlockCopy(blob, 32, cipher, 0, cipher.Length)
        Using aes As New AesGcm(key, 16)
            aes.Decrypt(nonce, cipher, tag, plain, context)
        End Using
        Return plain
    End Function
    ''' <summary>
    ''' Used in exception filters. Returns true only when a version 1 or 2 envelope fails with a
    ''' crypto, permission, operation or I/O error. Callers then show an unavailable older record,
    ''' while version 3 failures still propagate.
    ''' </summary>
    Private Shared Function IsUnavailableLegacy(ByVal blob As Byte(), ByVal ex As Exception) As Boolean
        If blob.Length < 4 Then Return False
        Dim version As Integer = BitConverter.ToInt32(blob, 0)
        Return (version = 1 OrElse version = 2) AndAlso (TypeOf ex Is System.Security.Cryptography.CryptographicException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException)
    End Function
    ''' <summary>
    ''' Returns empty when the vault folder is reachable, otherwise VaultPath's message.
    ''' </summary>
    Public Shared Function VaultStatus() As String
        Try
            VaultPath() : Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Tests a certificate for version 1 envelopes before saving its thumbprint. Every version 1
    ''' profile and document metadata blob is decrypted with it. A certificate that cannot open
    ''' existing data therefore fails here instead of after being saved.
    ''' </summary>
    Public Shared Sub ConfigureCertificate(ByVal s As UserSession, ByVal thumbprint As String)
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection
            If s Is Nothing OrElse s.Role <> "Administrator" OrElse Not StoreAuth.SessionIsCurrent(c, s) OrElse Not FeatureSettings.Enabled(c, s, "PersonnelRecords") Then Throw New UnauthorizedAccessException("Administrator permission required.")
            If Not NetworkSync.Enabled Then
                Throw New InvalidOperationException("Connect to the shared Workforce database before selecting the personnel key.")
            End If
            Using cert As X509Certificate2 = Certificate(thumbprint)
                If Date.Now < cert.NotBefore OrElse Date.Now > cert.NotAfter Then Throw New InvalidOperationException("Certificate is expired or not yet valid.")
                Using rsa As RSA = cert.GetRSAPrivateKey()
                    If rsa Is Nothing OrElse rsa.KeySize < 2048 Then Throw New InvalidOperationException("RSA 2048-bit or stronger is required.")
                End Using
                For Each row As DataRow In Database.Table(c, "SELECT EmployeeId,Payload FROM PersonnelProtectedProfiles").Rows
                    ' The decrypted bytes are wiped at once; only whether decryption succeeds
                    ' matters.
                    If BitConverter.ToInt32(CType(row("Payload"), Byte()), 0) = 1 Then CryptographicOperations.ZeroMemory(UnsealLegacy(cert, CType(row("Payload"), Byte()), Aad(CLng(row("EmployeeId")), "profile", "details")))
                Next
                For Each row As DataRow In Database.Table(c, "SELECT Id,EmployeeId,Metadata FROM PersonnelDocuments").Rows
                    If BitConverter.ToInt32(CType(row("Metadata"), Byte()), 0) = 1 Then CryptographicOperations.ZeroMemory(UnsealLegacy(cert, CType(row("Metadata"), Byte()), Aad(CLng(row("EmployeeId")), CStr(row("Id")), "metadata")))
                Next
                ' Seals and unseals a random 32-byte sentinel under test associated data. This
                ' proves the certificate can both encrypt and decrypt even when no version 1 rows
                ' exist.
                Dim sentinel = RandomNumberGenerator.GetBytes(32) : Dim proof = UnsealLegacy(cert, SealLegacy(cert, sentinel, Aad(0, "setup", "test")), Aad(0, "setup", "test"))
                Try
                    If Not CryptographicOperations.FixedTimeEquals(sentinel, proof) Then Throw New CryptographicException("Certificate validation failed.")
                Finally
                    CryptographicOperations.ZeroMemory(sentinel) : CryptographicOperations.ZeroMemory(proof)
                End Try
                ' Stored for the Windows user so later runs find it. It is also set for this
                ' process, because a user-level write does not change the running process's
                ' environment, which Certificate reads.
                Environment.SetEnvironmentVariable("TALRENO_PERSONNEL_CERT_THUMBPRINT", cert.Thumbprint, EnvironmentVariableTarget.User)
                Environment.SetEnvironmentVariable("TALRENO_PERSONNEL_CERT_THUMBPRINT", cert.Thumbprint)
                Database.Audit(c, s.Id, "PersonnelKeyConfigured", "Settings", "PersonnelCertificate", "Authorized certificate selected for this Windows account")
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns one row combining roster columns, derived counts and the decrypted protected
    ''' profile. When the vault is locked the protected columns stay DBNull, but the row is still
    ''' returned.
    ''' </summary>
    Public Shared Function LoadRecord(ByVal s As UserSession, ByVal emp As Long) As DataRow
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection
            Demand(c, s, emp)
            ' The username and role subqueries take the lowest-id active account, with empty
            ' strings when there is none. The manager name uses a left join, so an employee
            ' without a supervisor still yields a row.
            Dim t As DataTable = Database.Table(c, "SELECT e.DSN,e.FirstName,e.LastName,e.Title,e.Division,e.Squad,e.UnitNumber,e.HireDate,e.SupervisorEmployeeId,e.UpdatedUtc RosterUpdatedUtc,e.Email WorkEmail,e.Active,COALESCE((SELECT Username FROM Users WHERE EmployeeId=e.Id AND Active=1 ORDER BY Id LIMIT 1),'') Username,COALESCE((SELECT Role FROM Users WHERE EmployeeId=e.Id AND Active=1 ORDER BY Id LIMIT 1),'') Role,COALESCE(m.FirstName||' '||m.LastName,'') ManagerName,(SELECT COUNT(*) FROM Employees dr WHERE dr.SupervisorEmployeeId=e.Id AND dr.Active=1) DirectReports,(SELECT COUNT(*) FROM PersonnelDocuments d WHERE d.EmployeeId=e.Id) DocumentCount FROM Employees e LEFT JOIN Employees m ON m.Id=e.SupervisorEmployeeId WHERE e.Id=@e", "@e", emp)
            If t.Rows.Count <> 1 Then Throw New ArgumentException("Employee not found.")
            For Each f As String In ProtectedFields : t.Columns.Add(f, GetType(String)) : Next
            t.Columns.Add("LegacyProfileUnavailable", GetType(Boolean)) : t.Columns.Add("PriorProfilePreserved", GetType(Boolean)) : t.Columns.Add("Photo", GetType(Byte())) : t.Columns.Add("ProfileUpdatedUtc", GetType(String)) : t.Columns.Add("EmployeeRecordOnly", GetType(String))
            Dim r As DataRow = t.Rows(0)
            ' True when SaveRecord has copied an older envelope for this employee into the
            ' recovery table.
            r("LegacyProfileUnavailable") = False : r("PriorProfilePreserved") = Convert.ToInt64(Database.Scalar(c, "SELECT COUNT(*) FROM PersonnelProfileRecovery WHERE EmployeeId=@e", "@e", emp)) > 0
            ' "1" when no active user account is linked to the employee.
            r("EmployeeRecordOnly") = If(CStr(r("Username")) = "", "1", "0")
            If ProtectionStatus() = "" Then
                Dim p As DataTable = Database.Table(c, "SELECT Payload,UpdatedUtc FROM PersonnelProtectedProfiles WHERE EmployeeId=@e", "@e", emp)
                If p.Rows.Count = 1 Then
                    ' The revision is set before decryption, so the caller holds the UpdatedUtc
                    ' value SaveRecord checks even when an older envelope cannot be opened.
                    DemandKey(s) : r("ProfileUpdatedUtc") = p.Rows(0)("UpdatedUtc")
                    Dim pb() As Byte = CType(p.Rows(0)("Payload"), Byte()) : Dim b() As Byte = Nothing
                    Try
                        b = Unseal(pb, Aad(emp, "profile", "details"))
                    Catch ex As Exception When IsUnavailableLegacy(pb, ex)
                        ' Returns early with the flag set. The protected columns stay DBNull, and
                        ' the badge and call-sign overrides below are not applied.
                        r("LegacyProfileUnavailable") = True : Return r
                    End Try
                    Try
                        Dim values As Dictionary(Of String, String) = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(b)
                        For Each f As String In ProtectedFields
                            ' Keys absent from the stored JSON leave their column DBNull, so
                            ' adding a name to ProtectedFields needs no change to existing
                            ' payloads.
                            If values.ContainsKey(f) Then r(f) = values(f)
                        Next
                        If values.ContainsKey("Photo") AndAlso values("Photo") <> "" Then r("Photo") = Convert.FromBase64String(values("Photo"))
                        r("ProfileUpdatedUtc") = p.Rows(0)("UpdatedUtc")
                    Finally
                        CryptographicOperations.ZeroMemory(b)
                    End Try
                End If
            End If
            ' Applied after decryption, so the roster DSN always overrides stored badge number and
            ' radio call-sign values. For DSN 1234 both columns read "1234".
            r("BadgeNumber") = Convert.ToString(r("DSN")) : r("RadioCallSign") = Convert.ToString(r("DSN"))
            Return r
        End Using
    End Function
    ''' <summary>
    ''' Updates one protected field for onboarding on the caller's connection, and only three keys
    ''' are allowed. It decrypts the existing payload, overwrites that key and keeps the rest. The
    ''' whole profile is then resealed and upserted with a new UpdatedUtc. That new revision makes
    ''' any SaveRecord based on an older LoadRecord fail its revision check.
    ''' </summary>
    Friend Shared Sub SetOnboardingProfileField(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession, ByVal emp As Long, ByVal key As String, ByVal value As String)
        Demand(c, s, emp) : DemandKey(s)
        If Not Access.Can(s, "EditHR") OrElse Not {"POSTReference", "POSTLicenseStatus", "EmploymentStartDate"}.Contains(key) Then Throw New UnauthorizedAccessException()
        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim existing As DataTable = Database.Table(c, "SELECT Payload FROM PersonnelProtectedProfiles WHERE EmployeeId=@e", "@e", emp)
        If existing.Rows.Count = 1 Then
            Dim b = Unseal(CType(existing.Rows(0)("Payload"), Byte()), Aad(emp, "profile", "details"))
            Try
                values = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(b)
            Finally
                CryptographicOperations.ZeroMemory(b)
            End Try
        End If
        values(key) = value
        Dim plain = JsonSerializer.SerializeToUtf8Bytes(values)
        Try
            Dim s2 = Seal(plain, Aad(emp, "profile", "details"))
            Database.Execute(c, "INSERT INTO PersonnelProtectedProfiles(EmployeeId,Payload,UpdatedUtc) VALUES(@e,@p,@u) ON CONFLICT(EmployeeId) DO UPDATE SET Payload=excluded.Payload,UpdatedUtc=excluded.UpdatedUtc", "@e", emp, "@p", s2, "@u", Database.NowUtc())
        Finally
            CryptographicOperations.ZeroMemory(plain)
        End Try
        Database.Audit(c, s.Id, "OnboardingProfileSync", "Employee", emp.ToString(), "Updated protected field: " & key)
    End Sub
    ''' <summary>
    ''' Protected credentials need the Administrator role on top of personnel access and HR editing
    ''' rights.
    ''' </summary>
    Friend Shared Function CanManageOnboardingCredentials(ByVal s As UserSession) As Boolean
        Return s IsNot Nothing AndAlso s.Role = "Administrator" AndAlso Allowed(s) AndAlso Access.Can(s, "EditHR")
    End Function
    Private Shared Sub DemandOnboardingCredentials(ByVal c As Microsoft.Data.Sqlite.SqliteConnection, ByVal s As UserSession, ByVal emp As Long)
        Demand(c, s, emp) : DemandKey(s)
        If Not CanManageOnboardingCredentials(s) Then Throw New UnauthorizedAccessException("Administrator and HR editing access are required for protected credentials.")
    End Sub
    ''' <summary>
    ''' Only these five slot names are accepted. The slot is also part of the associated data, so
    ''' each envelope opens only under its own slot.
    ''' </summary>
    Private Shared Sub CheckCredentialSlot(ByVal slot As String)
        If Not {"WorkEmail", "Laptop", "CentralSquare", "MSA", "Evidence"}.Contains(slot) Then Throw New ArgumentException("Invalid credential slot.")
    End Sub
    ''' <summary>
    ''' Returns each saved slot's UpdatedUtc, which callers pass back as expectedRevision to
    ''' SaveOnboardingCredential. Slots without a row are absent from the dictionary.
    ''' </summary>
    Friend Shared Function OnboardingCredentialRevisions(ByVal s As UserSession, ByVal emp As Long) As Dictionary(Of String, String)
        Using scope = Database.OpenScope()
            DemandOnboardingCredentials(scope.Connection, s, emp)
            Return Database.Table(scope.Connection, "SELECT Slot,UpdatedUtc FROM OnboardingCredentials WHERE EmployeeId=@e", "@e", emp).AsEnumerable().ToDictionary(Function(r) CStr(r("Slot")), Function(r) CStr(r("UpdatedUtc")), StringComparer.Ordinal)
        End Using
    End Function
    ''' <summary>
    ''' Stores or replaces one credential, or deletes it when the value is empty, under the write
    ''' lock with an optimistic revision check. For a slot never saved the scalar is Nothing and
    ''' Convert.ToString gives "", so the caller passes "". A stale revision, left over after
    ''' another workstation saved, is rejected.
    ''' </summary>
    Friend Shared Sub SaveOnboardingCredential(ByVal s As UserSession, ByVal emp As Long, ByVal slot As String, ByVal value As String, ByVal expectedRevision As String)
        CheckCredentialSlot(slot) : If value.Length > 512 Then Throw New ArgumentException("Password exceeds the 512-character limit.")
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : DemandOnboardingCredentials(c, s, emp)
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                Dim current = Convert.ToString(Database.Scalar(c, "SELECT UpdatedUtc FROM OnboardingCredentials WHERE EmployeeId=@e AND Slot=@s", "@e", emp, "@s", slot))
                If current <> expectedRevision Then Throw New InvalidOperationException("Credential changed on another workstation. Refresh first.")
                If value = "" Then
                    Database.Execute(c, "DELETE FROM OnboardingCredentials WHERE EmployeeId=@e AND Slot=@s", "@e", emp, "@s", slot)
                Else
                    Dim bytes = Encoding.UTF8.GetBytes(value)
                    Try
                        Dim env = Seal(bytes, Aad(emp, slot, "onboarding-credential")) : Database.Execute(c, "INSERT INTO OnboardingCredentials(EmployeeId,Slot,Envelope,UpdatedUtc) VALUES(@e,@s,@p,@u) ON CONFLICT(EmployeeId,Slot) DO UPDATE SET Envelope=excluded.Envelope,UpdatedUtc=excluded.UpdatedUtc", "@e", emp, "@s", slot, "@p", env, "@u", Database.NowUtc())
                    Finally
                        CryptographicOperations.ZeroMemory(bytes)
                    End Try
                End If
                ' The audit record is written before COMMIT. A rolled-back change therefore leaves
                ' no audit entry, and a committed one always has one.
                Database.Audit(c, s.Id, If(value = "", "RemoveOnboardingCredential", "SaveOnboardingCredential"), "Employee", emp.ToString(), slot) : Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Decrypts one credential and records every view in the audit log. A missing row raises an
    ''' error instead of returning an empty string.
    ''' </summary>
    Friend Shared Function ReadOnboardingCredential(ByVal s As UserSession, ByVal emp As Long, ByVal slot As String) As String
        CheckCredentialSlot(slot)
        Using scope = Database.OpenScope()
            Dim c = scope.Connection : DemandOnboardingCredentials(c, s, emp)
            Dim t = Database.Table(c, "SELECT Envelope FROM OnboardingCredentials WHERE EmployeeId=@e AND Slot=@s", "@e", emp, "@s", slot)
            If t.Rows.Count <> 1 Then Throw New InvalidOperationException("No saved password. Refresh first.")
            Dim b = Unseal(CType(t.Rows(0)("Envelope"), Byte()), Aad(emp, slot, "onboarding-credential"))
            Try
                Database.Audit(c, s.Id, "ViewOnboardingCredential", "Employee", emp.ToString(), slot) : Return Encoding.UTF8.GetString(b)
            Finally
                CryptographicOperations.ZeroMemory(b)
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Replaces the whole protected profile rather than merging. Every name in ProtectedFields is
    ''' written, with missing keys becoming "", and Photo is stored only when a photo is given.
    ''' Sealing happens before the write lock. One transaction then checks the revision, may
    ''' preserve the older envelope, applies roster and delegate changes and upserts the profile;
    ''' any failure rolls all of it back.
    ''' </summary>
    Public Shared Sub SaveRecord(ByVal s As UserSession, ByVal emp As Long, ByVal values As IDictionary(Of String, Object), ByVal photo() As Byte, ByVal expectedRevision As String, Optional ByVal preserveLegacy As Boolean = False)
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : Demand(c, s, emp)
            If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException("HR editing permission required.")
            Dim m As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each k As String In ProtectedFields
                Dim v As String = If(values.ContainsKey(k), Convert.ToString(values(k)), "")
                ' The three free-form register fields allow 500,000 characters; all others allow
                ' 4,000.
                If v.Length > If({"TrainingRecords", "CustomFieldAnswers", "EquipmentRegister"}.Contains(k), 500000, 4000) Then Throw New ArgumentException("Field too long: " & k)
                If k = "IsFieldTrainingOfficer" Then
                    If v <> "" AndAlso v <> "0" AndAlso v <> "1" Then Throw New ArgumentException("Select a valid FTO status.")
                    ' Blank is stored as "0", so the stored FTO flag is always "0" or "1".
                    v = If(v = "1", "1", "0")
                End If
                ' These fields accept blank or up to four digits: "1234" and "12" pass, "12345"
                ' and "12-4" fail.
                If {"SSN", "BankAccountMask", "RoutingMask"}.Contains(k) AndAlso v <> "" AndAlso (v.Length > 4 OrElse v.Any(Function(ch) Not Char.IsDigit(ch))) Then Throw New ArgumentException("Enter only the last four digits for " & k & ".")
                m(k) = v
            Next
            If photo IsNot Nothing Then
                ' The 1,048,576-byte limit applies to the raw image; base64 makes it about a third
                ' larger inside the sealed JSON.
                If photo.Length > 1048576 Then Throw New ArgumentException("Processed profile photo exceeds the 1 MB storage limit. Reopen the crop editor to resize it.")
                m("Photo") = Convert.ToBase64String(photo)
            End If
            DemandKey(s) : Dim plain() As Byte = JsonSerializer.SerializeToUtf8Bytes(m)
            Try
                Dim sealed() As Byte = Seal(plain, Aad(emp, "profile", "details"))
                Database.Execute(c, "BEGIN IMMEDIATE")
                Try
                    ' With no profile row the scalar is Nothing, which Convert.ToString turns into
                    ' "", so a first save must pass "" as expectedRevision.
                    If Convert.ToString(Database.Scalar(c, "SELECT UpdatedUtc FROM PersonnelProtectedProfiles WHERE EmployeeId=@e", "@e", emp)) <> expectedRevision Then Throw New InvalidOperationException("This profile changed on another workstation. Reopen it before editing.")
                    If preserveLegacy Then
                        ' Copies the current envelope to the recovery table under two conditions:
                        ' it still has the expected revision, and its first four bytes, as
                        ' little-endian hex, mark version 1 or 2. Exactly one row must be copied,
                        ' or nothing is saved.
                        If Database.Execute(c, "INSERT INTO PersonnelProfileRecovery(EmployeeId,Payload,OriginalUpdatedUtc,PreservedUtc) SELECT EmployeeId,Payload,UpdatedUtc,@u FROM PersonnelProtectedProfiles WHERE EmployeeId=@e AND UpdatedUtc=@r AND hex(substr(Payload,1,4)) IN ('01000000','02000000')", "@u", Database.NowUtc(), "@e", emp, "@r", expectedRevision) <> 1 Then Throw New InvalidOperationException("The original profile could not be preserved. No changes were saved.")
                        Database.Audit(c, s.Id, "PersonnelLegacyProfilePreserved", "Employee", emp.ToString(), "Original encrypted profile retained before saving new information")
                    End If
                    ' Roster changes apply only when the caller supplies ExpectedRoster, the
                    ' Employees.UpdatedUtc it loaded. A mismatch means another workstation changed
                    ' the roster.
                    If values.ContainsKey("ExpectedRoster") Then
                        Dim current As DataTable = Database.Table(c, "SELECT FirstName,LastName,Title,Division,Squad,UnitNumber,HireDate,Email,SupervisorEmployeeId,UpdatedUtc FROM Employees WHERE Id=@e", "@e", emp)
                        If current.Rows.Count <> 1 OrElse CStr(current.Rows(0)("UpdatedUtc")) <> Convert.ToString(values("ExpectedRoster")) Then Throw New InvalidOperationException("The employee roster changed. Reopen the record before saving.")
                        Dim firstName As String = Convert.ToString(values("FirstName")).Trim(), lastName As String = Convert.ToString(values("LastName")).Trim(), hireDateText As String = Convert.ToString(values("HireDate"))
                        Dim parsedHireDate As DateTime
                        ' Names are required after trimming. A hire date must be blank or exactly
                        ' yyyy-MM-dd, so "2021-03-05" passes and "3/5/2021" fails.
                        If firstName = "" OrElse lastName = "" OrElse (hireDateText <> "" AndAlso Not DateTime.TryParseExact(hireDateText, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, parsedHireDate)) Then Throw New ArgumentException("First name and last name are required; enter a valid hire date if known.")
                        Dim squadName As String = SquadLabels.Normalize(Convert.ToString(values("Squad")))
                        Dim currentRow As DataRow = current.Rows(0)
                        ' An absent UnitNumber key keeps the current unit rather than clearing it.
                        Dim unitNumber As String = If(values.ContainsKey("UnitNumber"), Convert.ToString(values("UnitNumber")).Trim(), CStr(currentRow("UnitNumber")))
                        If unitNumber.Length > 30 OrElse unitNumber.Any(Function(ch) Char.IsControl(ch)) Then Throw New ArgumentException("Vehicle unit must be 30 characters or fewer, on one line.")
                        AssetStore.ValidatePersonnelUnit(c, emp, CStr(currentRow("UnitNumber")), unitNumber)
                        Dim previousSupervisor As Long = If(currentRow.IsNull("SupervisorEmployeeId"), 0, CLng(currentRow("SupervisorEmployeeId")))
                        Dim supervisorId As Long = If(values.ContainsKey("SupervisorEmployeeId"), Convert.ToInt64(values("SupervisorEmployeeId")), previousSupervisor)
                        ' A new non-zero supervisor must be active and must not sit below this
                        ' employee. The walk follows SupervisorEmployeeId upward from the new
                        ' supervisor, and visited starts with the employee, so reaching them again
                        ' means a loop. Example: employee 7 gets supervisor 9, whose supervisor is
                        ' 7. Adding 9 succeeds, 7 is already present, and the save fails. A null
                        ' supervisor ends the walk.
                        If supervisorId <> previousSupervisor AndAlso supervisorId <> 0 Then
                            If CInt(Database.Scalar(c, "SELECT COUNT(*) FROM Employees WHERE Id=@id AND Active=1", "@id", supervisorId)) <> 1 Then Throw New ArgumentException("Select an active supervisor.")
                            Dim visited As New HashSet(Of Long) From {emp}
                            Dim managerId = supervisorId
                            Do While managerId <> 0
                                If Not visited.Add(managerId) Then Throw New ArgumentException("The supervisor assignment would create a reporting loop.")
                                Dim nextManager = Database.Scalar(c, "SELECT SupervisorEmployeeId FROM Employees WHERE Id=@id", "@id", managerId)
                                managerId = If(nextManager Is Nothing OrElse IsDBNull(nextManager), 0, Convert.ToInt64(nextManager))
                            Loop
                        End If
                        ' Employees is updated only when some roster value differs. Saving an
                        ' unchanged roster keeps its UpdatedUtc, so other editors' ExpectedRoster
                        ' stays valid.
                        If unitNumber <> CStr(currentRow("UnitNumber")) OrElse supervisorId <> previousSupervisor OrElse firstName <> CStr(currentRow("FirstName")) OrElse lastName <> CStr(currentRow("LastName")) OrElse Convert.ToString(values("Title")) <> CStr(currentRow("Title")) OrElse Convert.ToString(values("Division")) <> CStr(currentRow("Division")) OrElse squadName <> CStr(currentRow("Squad")) OrElse hireDateText <> Convert.ToString(currentRow("HireDate")) OrElse Convert.ToString(values("WorkEmail")) <> Convert.ToString(currentRow("Email")) Then
                            ' A blank hire date and supervisor 0 are stored as NULL.
                            Database.Execute(c, "UPDATE Employees SET FirstName=@f,LastName=@l,Title=@t,Division=@d,Squad=@s,UnitNumber=@unit,HireDate=@h,Email=@m,SupervisorEmployeeId=@sup,UpdatedUtc=@u WHERE Id=@e", "@f", firstName, "@l", lastName, "@t", Convert.ToString(values("Title")), "@d", Convert.ToString(values("Division")), "@s", squadName, "@unit", unitNumber, "@h", If(hireDateText <> "", CType(hireDateText, Object), DBNull.Value), "@m", Convert.ToString(values("WorkEmail")), "@sup", If(supervisorId = 0, DBNull.Value, CType(supervisorId, Object)), "@u", Database.NowUtc(), "@e", emp)
                            Database.Audit(c, s.Id, "PersonnelRosterUpdate", "Employee", emp.ToString(), "Updated roster identity, position, assignment or hire date")
                            ' A supervisor change gets its own audit entry with the old and new
                            ' ids, where 0 means none.
                            If supervisorId <> previousSupervisor Then Database.Audit(c, s.Id, "PersonnelSupervisorUpdate", "Employee", emp.ToString(), "Supervisor assignment changed", previousSupervisor.ToString(), supervisorId.ToString())
                        End If
                    End If
                    If values.ContainsKey("LeaveDelegateId") Then
                        WorkforceStore.SetDelegateInTransaction(c, s, emp, Convert.ToInt64(values("LeaveDelegateId")))
                    End If
                    ' Uses the envelope sealed before the transaction. The new UpdatedUtc becomes
                    ' the revision that later saves must present.
                    Database.Execute(c, "INSERT INTO PersonnelProtectedProfiles(EmployeeId,Payload,UpdatedUtc) VALUES(@e,@p,@u) ON CONFLICT(EmployeeId) DO UPDATE SET Payload=excluded.Payload,UpdatedUtc=excluded.UpdatedUtc", "@e", emp, "@p", sealed, "@u", Database.NowUtc())
                    Database.Audit(c, s.Id, "PersonnelUpdate", "Employee", emp.ToString(), "Updated encrypted personnel details")
                    Database.Execute(c, "COMMIT")
                Catch
                    Database.Execute(c, "ROLLBACK") : Throw
                End Try
            Finally
                CryptographicOperations.ZeroMemory(plain)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Returns up to 200 audit entries, newest first, whose action starts with "Personnel".
    ''' Onboarding credential and profile-sync actions do not match that prefix.
    ''' </summary>
    Public Shared Function History(ByVal s As UserSession, ByVal emp As Long) As DataTable
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : Demand(c, s, emp)
            Return Database.Table(c, "SELECT OccurredUtc DateUtc,Action,Detail FROM AuditLog WHERE EntityType='Employee' AND EntityId=@id AND Action LIKE 'Personnel%' ORDER BY Id DESC LIMIT 200", "@id", emp.ToString())
        End Using
    End Function
    ''' <summary>
    ''' Builds a string table with one row per document, newest first. A document still gets a row,
    ''' with placeholder text and an Access status, in two cases: its metadata needs an older key
    ''' that fails, or its JSON is unreadable. One bad record does not hide the rest.
    ''' </summary>
    Public Shared Function List(ByVal s As UserSession, ByVal emp As Long) As DataTable
        Dim r As New DataTable()
        For Each n As String In New String() {"Id", "Category", "Document", "Uploaded", "Status", "Reference", "EffectiveDate", "Notes", "Access"} : r.Columns.Add(n) : Next
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : Demand(c, s, emp)
            Dim t As DataTable = Database.Table(c, "SELECT Id,Metadata,CreatedUtc,Archived FROM PersonnelDocuments WHERE EmployeeId=@e ORDER BY CreatedUtc DESC", "@e", emp)
            ' With no documents the empty table returns before DemandKey, so this works even while
            ' the vault is locked.
            If t.Rows.Count = 0 Then Return r
            DemandKey(s)
            For Each row As DataRow In t.Rows
                Dim id As String = CStr(row("Id")) : Dim mb() As Byte = CType(row("Metadata"), Byte()) : Dim m() As Byte = Nothing
                Try
                    m = Unseal(mb, Aad(emp, id, "metadata"))
                Catch ex As Exception When IsUnavailableLegacy(mb, ex)
                    r.Rows.Add(id, "Previous records", "Protected document " & id.Substring(0, 8), CStr(row("CreatedUtc")), If(CInt(row("Archived")) = 1, "Archived", "Active"), "", "", "Original encrypted file preserved", "Original key needed") : Continue For
                End Try
                Try
                    ' Metadata is the JSON array written by Upload: file name, category,
                    ' reference, effective date, notes. The first two entries are required; later
                    ' ones default to "".
                    Dim x As String() = JsonSerializer.Deserialize(Of String())(Encoding.UTF8.GetString(m))
                    If x Is Nothing OrElse x.Length < 2 Then Throw New IO.InvalidDataException("Invalid protected document metadata.")
                    r.Rows.Add(id, x(1), x(0), CStr(row("CreatedUtc")), If(CInt(row("Archived")) = 1, "Archived", "Active"), If(x.Length > 2, x(2), ""), If(x.Length > 3, x(3), ""), If(x.Length > 4, x(4), ""), "Available")
                Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is IO.InvalidDataException
                    r.Rows.Add(id, "Previous records", "Protected document " & id.Substring(0, Math.Min(8, id.Length)), CStr(row("CreatedUtc")), If(CInt(row("Archived")) = 1, "Archived", "Active"), "", "", "Metadata unreadable; original preserved", "Metadata unavailable") : Continue For
                Finally
                    CryptographicOperations.ZeroMemory(m)
                End Try
            Next
        End Using
        Return r
    End Function
    ''' <summary>
    ''' Encrypts a file into the vault folder under a random id and stores its encrypted metadata in
    ''' the database. The original file name lives only inside the metadata, so the stored name
    ''' reveals nothing. Content and metadata are sealed with different purposes in the associated
    ''' data, so neither can be passed off as the other.
    ''' </summary>
    Public Shared Sub Upload(ByVal s As UserSession, ByVal emp As Long, ByVal source As String, ByVal category As String, Optional ByVal reference As String = "", Optional ByVal effectiveDate As String = "", Optional ByVal notes As String = "")
        category = If(category, "").Trim() : If reference.Length > 150 OrElse effectiveDate.Length > 10 OrElse notes.Length > 1000 Then Throw New ArgumentException("Document details exceed the allowed length.")
        Dim fileName As String = IO.Path.GetFileName(source)
        If category.Length = 0 OrElse category.Length > 100 OrElse fileName.Length > 200 OrElse Not Extensions.Contains(IO.Path.GetExtension(fileName).ToLowerInvariant()) Then Throw New ArgumentException("Choose a category and a supported document type.")
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : Demand(c, s, emp)
            If Not Access.Can(s, "PersonnelDocumentsUpload") Then Throw New UnauthorizedAccessException("Personnel document upload permission required.")
            DemandKey(s)
            Using fs As New IO.FileStream(source, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                ' Refuses empty files and files over MaxBytes; an accepted file is then read whole
                ' into memory.
                If fs.Length <= 0 OrElse fs.Length > MaxBytes Then Throw New ArgumentException("Each document must be between 1 byte and 10 MB.")
                Dim b(CInt(fs.Length - 1)) As Byte : fs.ReadExactly(b, 0, b.Length)
                Try
                    Dim id As String = Guid.NewGuid().ToString("N"), meta() As Byte = Seal(JsonSerializer.SerializeToUtf8Bytes(New String() {fileName, category, reference, effectiveDate, notes}), Aad(emp, id, "metadata")), enc() As Byte = Seal(b, Aad(emp, id, "content"))
                    Dim out As String = IO.Path.Combine(VaultPath(), id & ".talreno-document")
                    ' The encrypted file is created with CreateNew and flushed to disk before the
                    ' database row is committed. A committed row therefore always refers to a
                    ' fully written file.
                    Using o As New IO.FileStream(out, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                        o.Write(enc, 0, enc.Length) : o.Flush(True)
                    End Using
                    Database.Execute(c, "BEGIN IMMEDIATE")
                    Try
                        Database.Execute(c, "INSERT INTO PersonnelDocuments(Id,EmployeeId,Metadata,CreatedUtc,CreatedBy) VALUES(@id,@e,@m,@u,@by)", "@id", id, "@e", emp, "@m", meta, "@u", Database.NowUtc(), "@by", s.Id)
                        Database.Audit(c, s.Id, "PersonnelUpload", "Employee", emp.ToString(), "Uploaded encrypted personnel document " & id) : Database.Execute(c, "COMMIT")
                    Catch
                        Database.Execute(c, "ROLLBACK") : Throw
                    End Try
                Finally
                    CryptographicOperations.ZeroMemory(b)
                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Decrypts one document for its employee. The id must parse as a 32-hex-digit "N" GUID, so it
    ''' can only name a file directly inside the vault folder. Archived documents and other
    ''' employees' documents are refused before the file is opened. The view is audited only after
    ''' decryption succeeds.
    ''' </summary>
    Public Shared Function OpenDocument(ByVal s As UserSession, ByVal emp As Long, ByVal id As String) As Byte()
        Dim parsed As Guid : If Not Guid.TryParseExact(id, "N", parsed) Then Throw New ArgumentException("Invalid document selection.")
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : Demand(c, s, emp)
            If Convert.ToInt32(Database.Scalar(c, "SELECT COUNT(*) FROM PersonnelDocuments WHERE Id=@id AND EmployeeId=@e AND Archived=0", "@id", id, "@e", emp)) <> 1 Then Throw New UnauthorizedAccessException("Document unavailable or archived.")
            Dim b() As Byte
            Using fs As New IO.FileStream(IO.Path.Combine(VaultPath(), id & ".talreno-document"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                If fs.Length > MaxBytes + 4096 Then Throw New IO.InvalidDataException("Document exceeds size limit.")
                b = New Byte(CInt(fs.Length - 1)) {} : fs.ReadExactly(b, 0, b.Length)
            End Using
            DemandKey(s) : Dim result() As Byte = Unseal(b, Aad(emp, id, "content"))
            Database.Audit(c, s.Id, "PersonnelView", "Employee", emp.ToString(), "Viewed encrypted personnel document " & id)
            Return result
        End Using
    End Function
    ''' <summary>
    ''' Only records that a document was exported; it reads and decrypts nothing.
    ''' </summary>
    Public Shared Sub AuditExport(ByVal s As UserSession, ByVal emp As Long, ByVal id As String)
        Using sc = Database.OpenScope()
            Demand(sc.Connection, s, emp) : Database.Audit(sc.Connection, s.Id, "PersonnelDownload", "Employee", emp.ToString(), id)
        End Using
    End Sub
    ''' <summary>
    ''' Archives or restores a document. The update matches only rows whose Archived value differs,
    ''' and exactly one row must change. Repeating the same request, or naming another employee's
    ''' document, therefore fails and rolls back.
    ''' </summary>
    Public Shared Sub SetArchived(ByVal s As UserSession, ByVal emp As Long, ByVal id As String, ByVal archived As Boolean)
        Using sc = Database.OpenScope()
            Dim c As Microsoft.Data.Sqlite.SqliteConnection = sc.Connection : Demand(c, s, emp) : DemandKey(s)
            If Not Access.Can(s, "EditHR") Then Throw New UnauthorizedAccessException("HR editing permission required.")
            Database.Execute(c, "BEGIN IMMEDIATE")
            Try
                If Database.Execute(c, "UPDATE PersonnelDocuments SET Archived=@a WHERE Id=@id AND EmployeeId=@e AND Archived<>@a", "@a", If(archived, 1, 0), "@id", id, "@e", emp) <> 1 Then Throw New ArgumentException("Document unavailable or status already changed.")
                Database.Audit(c, s.Id, If(archived, "PersonnelArchive", "PersonnelRestore"), "Employee", emp.ToString(), id) : Database.Execute(c, "COMMIT")
            Catch
                Database.Execute(c, "ROLLBACK") : Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Names of the protected profile fields. LoadRecord adds a column for each and fills it from
    ''' the decrypted JSON, and SaveRecord writes each one into the sealed payload. BadgeNumber and
    ''' RadioCallSign are stored too, but LoadRecord overwrites them from the roster DSN.
    ''' </summary>
    Public Shared ReadOnly ProtectedFields() As String = {
        "Prefix", "MiddleName", "Suffix", "Nickname", "BirthDate", "Phone", "Mobile", "PersonalEmail", "SSN",
        "Gender", "MaritalStatus", "LanguagesSpoken", "Initials", "QuickBooksReferenceName", "HideBirthday",
        "IsFieldTrainingOfficer", "AddressLine1", "AddressLine2", "Country", "State", "City", "ZipCode",
        "WorkSchedule", "QboId", "BankName", "BankAccountMask", "RoutingMask", "OptionalInformation",
        "EmergencyContactName", "EmergencyContactRelationship", "EmergencyContactPhone", "EmergencyContactAlternate",
        "PreferredName", "Pronouns", "EmploymentType", "AssignmentLocation", "OfficePhone", "RadioCallSign",
        "BadgeNumber", "POSTReference", "POSTExpiration", "POSTLicenseClass", "POSTIssued", "POSTLicenseStatus",
        "TrainingRecords", "AnnualCLEETarget", "ApprovedCLEETarget", "ProbationEnd", "UniformSizes",
        "SpecialAssignments", "CustomLabel1", "CustomValue1", "CustomLabel2", "CustomValue2", "CustomLabel3",
        "CustomValue3", "CustomFieldAnswers", "EquipmentRegister", "BloodType", "BloodTypeVerification",
        "BloodTypeVerifiedDate", "EmergencyMedicalNotes", "MedicalContactName", "MedicalContactPhone",
        "SecondaryEmergencyName", "SecondaryEmergencyPhone", "SecondaryEmergencyRelationship",
        "DriverLicenseNumber", "DriverLicenseState", "DriverLicenseExpiry", "DutyStatus", "OfficerType",
        "EmploymentStartDate", "CommissionDate", "OathDate", "FieldTrainingStatus", "FieldTrainingCompleted",
        "AcademyName", "AcademyGraduation", "EducationLevel", "Degree", "SchoolName", "PriorAgency",
        "PriorServiceYears", "WorkLocation", "CountyEmailAlias", "EmergencyNotificationPreference",
        "EmergencyContactAddress", "EmergencyContactEmail"}
End Class
