/*
 * Decides at startup whether to hand over to a newer verified release instead of continuing in the
 * current process. RunAsync fetches a signed manifest, checks it with a public key embedded in the
 * assembly, downloads the package under size and SHA-256 checks, and extracts it into a staging
 * folder under path and size rules. It then moves the staging folder into a per-version folder and
 * launches it. CachedNewer and FindInstalled reuse earlier installs, even when the service is
 * unreachable. Every failure becomes user-facing text through Explain, and RunAsync returns true
 * only when a new process was started.
 */
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace TALRENO.Workforce.Wpf;

/// <summary>Startup update gate. It verifies a trusted signed release, stages it side-by-side,
/// then starts the verified version.</summary>
internal static class StartupUpdater
{
    const string RootUrl = "https://updates.example/workforce/";
    const string ExeName = "TALRENO Workforce WPF.exe";
    /// <summary>
    /// MaxPackage bounds the signed bytes field of a release, while MaxExpanded bounds the running
    /// sum of uncompressed entry lengths in Extract.
    /// </summary>
    const long MaxPackage = 512L * 1024 * 1024;
    const long MaxExpanded = 2048L * 1024 * 1024;
    /// <summary>
    /// Root holds the log, the install lock, temporary downloads and staging folders, while
    /// Versions holds only completed installs named v{version}-{hash}-{id}.
    /// </summary>
    static readonly string Root = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENO", "WorkforceAutoUpdate");
    static readonly string Versions = System.IO.Path.Combine(Root, "Versions");
    /// <summary>
    /// Only RunAsync assigns this, ending with either an outcome message or the Explain text of the
    /// failure.
    /// </summary>
    internal static string LastStatus { get; private set; } = "Checking for updates…";
    internal static Version CurrentVersion => Assembly.GetExecutingAssembly().GetName().Version ?? new Version(0,0,0,0);

    /// <summary>
    /// Envelope keeps the exact signed bytes so they can be stored beside an install and compared
    /// byte for byte by FindInstalled.
    /// </summary>
    sealed record Release(Version Version, string Package, string Hash, long Bytes, byte[] Envelope);
    /// <summary>
    /// Code is shown in square brackets after the message by Explain.
    /// </summary>
    sealed class UpdateServiceException : Exception { public UpdateServiceException(string code, string detail) : base(detail) { Code = code; } internal string Code { get; } }

    static string Explain(Exception ex)
    {
        // Arms are tried in order, so the two HttpRequestException cases with a specific error
        // must stay above the general one; timeouts from the callers' cancellation tokens arrive
        // as OperationCanceledException (or its subclass TaskCanceledException) and map to
        // TIMEOUT.
        return ex switch
        {
            UpdateServiceException s => $"{s.Message} [{s.Code}]",
            OperationCanceledException => "The update request timed out. Check the network and retry. [TIMEOUT]",
            HttpRequestException n when n.InnerException is System.Net.WebException { Status: System.Net.WebExceptionStatus.NameResolutionFailure } => "The update service hostname could not be resolved. Check DNS and network access. [DNS]",
            HttpRequestException n when n.InnerException is System.Net.WebException { Status: System.Net.WebExceptionStatus.SecureChannelFailure or System.Net.WebExceptionStatus.TrustFailure } => "The HTTPS connection could not be verified. Check the workstation clock and server certificate. [TLS]",
            HttpRequestException => "The update service could not be reached. Check the network and retry. [NETWORK]",
            JsonException or FormatException or KeyNotFoundException => "The signed update information is malformed. Ask IT to republish it. [MANIFEST_FORMAT]",
            CryptographicException => "The release verification key or signature could not be read. Contact IT. [CRYPTO]",
            InvalidDataException => "The update information or downloaded files failed validation. Contact IT. [VALIDATION]",
            UnauthorizedAccessException => "Windows denied access to the local update files. Contact IT. [LOCAL_ACCESS]",
            IOException => "The update files could not be read or written. Close other Workforce instances and check free disk space. [LOCAL_IO]",
            _ => "An unexpected update error occurred. Contact IT with the update log. [UNEXPECTED]"
        };
    }

    /// <summary>
    /// Turns any non-success status into an UpdateServiceException; for example, a 404 on the
    /// package gives code PACKAGE_HTTP_404.
    /// </summary>
    static void CheckResponse(HttpResponseMessage response, bool manifest)
    {
        if (response.IsSuccessStatusCode) return;
        var code = (int)response.StatusCode;
        var artifact = manifest ? "Update manifest" : "Update package";
        var errorCode = (manifest ? "MANIFEST_HTTP_" : "PACKAGE_HTTP_") + code;
        // 3xx responses reach this switch because Client turns off automatic redirects; they are
        // matched only after 404, 401 and 403 have been ruled out.
        var detail = code switch
        {
            404 => artifact + " not found (HTTP 404). Ask IT to upload the complete automatic release.",
            401 or 403 => $"{artifact} access denied (HTTP {code}). Check hosting permissions.",
            >= 300 and < 400 => $"{artifact} was redirected (HTTP {code}). Configure the direct HTTPS download location.",
            _ => $"{artifact} request failed (HTTP {code}). Check hosting availability."
        };
        throw new UpdateServiceException(errorCode, detail);
    }

    static HttpClient Client()
    {
        // With redirects off, a 3xx response is reported by CheckResponse instead of being
        // followed to another location.
        var handler = new HttpClientHandler { AllowAutoRedirect = false };
        // The client never times out by itself; each caller's CancellationTokenSource sets the
        // limit, 12 seconds for the manifest and 12 minutes for the package.
        var client = new HttpClient(handler) { Timeout = Timeout.InfiniteTimeSpan };
        client.DefaultRequestHeaders.CacheControl = new System.Net.Http.Headers.CacheControlHeaderValue { NoCache = true };
        return client;
    }

    static RSA Publisher()
    {
        // A build without the embedded certificate fails here, before any network request is made;
        // callers own and dispose the returned RSA key.
        using var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("TALRENO.Workforce.UpdatePublisher.cer")
            ?? throw new UpdateServiceException("PUBLISHER_MISSING", "This build has no embedded update verification key. Install the published Workforce release, not an unconfigured development build.");
        using var copy = new MemoryStream();
        stream.CopyTo(copy);
        using var cert = new X509Certificate2(copy.ToArray());
        return cert.GetRSAPublicKey() ?? throw new UpdateServiceException("PUBLISHER_INVALID", "The embedded update verification key is invalid. Contact IT.");
    }

    static Release Verify(byte[] envelope, RSA key)
    {
        // The envelope is JSON with a base64 payload and signature, and the signature is checked
        // over the raw payload bytes before any payload field is read.
        using var outer = JsonDocument.Parse(envelope);
        // A missing property throws KeyNotFoundException and bad base64 throws FormatException,
        // which Explain reports as MANIFEST_FORMAT.
        var payload = Convert.FromBase64String(outer.RootElement.GetProperty("payload").GetString() ?? "");
        var signature = Convert.FromBase64String(outer.RootElement.GetProperty("signature").GetString() ?? "");
        if (!key.VerifyData(payload, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
            throw new UpdateServiceException("SIGNATURE_INVALID", "The update signature does not match this installation. Ask IT to publish with the original Workforce update-signing key.");
        using var doc = JsonDocument.Parse(payload);
        var r = doc.RootElement;
        if (r.GetProperty("format").GetInt32() != 1 || r.GetProperty("product").GetString() != "TALRENO Workforce" || r.GetProperty("platform").GetString() != "win-x64") throw new InvalidDataException("Unsupported release.");
        var v = r.GetProperty("version").GetString() ?? "";
        // Exactly four numeric parts are required, so "2.1.0" is rejected even though
        // Version.TryParse would accept it.
        if (!Regex.IsMatch(v, @"^\d+\.\d+\.\d+\.\d+$") || !Version.TryParse(v, out var version)) throw new InvalidDataException("Invalid release version.");
        var hash = r.GetProperty("sha256").GetString() ?? "";
        var package = r.GetProperty("package").GetString() ?? "";
        var bytes = r.GetProperty("bytes").GetInt64();
        if (!Regex.IsMatch(hash, "^[A-F0-9]{64}$") || package != $"Workforce-{version}-{hash}.zip" || bytes <= 0 || bytes > MaxPackage) throw new InvalidDataException("Invalid release package metadata.");
        return new Release(version, package, hash, bytes, envelope);
    }

    static async Task<Release> GetRelease(RSA key)
    {
        using var client = Client();
        using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(12));
        // Only headers are awaited so that the body can be streamed and capped below.
        using var response = await client.GetAsync(RootUrl + "latest.signed.json", HttpCompletionOption.ResponseHeadersRead, timeout.Token).ConfigureAwait(false);
        CheckResponse(response, manifest: true);
        using var input = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
        using var output = new MemoryStream();
        var buffer = new byte[8192];
        int count;
        while ((count = await input.ReadAsync(buffer, 0, buffer.Length, timeout.Token).ConfigureAwait(false)) != 0)
        {
            // The size is checked before writing, so the held metadata never exceeds 128 KiB, the
            // same limit applied to stored envelopes on disk.
            if (output.Length + count > 128 * 1024) throw new InvalidDataException("Release metadata too large.");
            output.Write(buffer, 0, count);
        }
        return Verify(output.ToArray(), key);
    }

    static void Log(string message)
    {
        // Logging failures are swallowed so that writing the log never changes the update outcome.
        try { Directory.CreateDirectory(Root); File.AppendAllText(System.IO.Path.Combine(Root, "Update.log"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {message}\r\n"); }
        catch { }
    }

    /// <summary>
    /// Runs only the manifest fetch and verification, taking no lock and downloading nothing; every
    /// error is returned as text rather than thrown.
    /// </summary>
    internal static async Task<string> CheckOnlyAsync()
    {
        try
        {
            using var key = Publisher();
            var release = await GetRelease(key);
            Log($"Manual check verified release {release.Version}; installed {CurrentVersion}.");
            return release.Version > CurrentVersion
                ? $"Version {release.Version} is available. Close and reopen Workforce to install automatically."
                : $"Workforce is up to date. Verified release {release.Version}.";
        }
        catch (Exception ex)
        {
            var detail = Explain(ex);
            Log("Manual check failed: " + detail);
            return detail;
        }
    }

    /// <summary>
    /// Accepts a folder only if its executable's file version equals the release version and its
    /// stored envelope is byte-identical to the verified one; a folder that throws while being read
    /// is skipped.
    /// </summary>
    static string? FindInstalled(Release release)
    {
        if (!Directory.Exists(Versions)) return null;
        foreach (var dir in Directory.EnumerateDirectories(Versions, $"v{release.Version}-{release.Hash}-*"))
        {
            try
            {
                var exe = System.IO.Path.Combine(dir, ExeName);
                var envelope = System.IO.Path.Combine(dir, "release.signed.json");
                if (File.Exists(exe)
                   && File.Exists(envelope)
                   && new FileInfo(envelope).Length <= 128 * 1024
                   && Version.TryParse(FileVersionInfo.GetVersionInfo(exe).FileVersion, out var installed)
                   && installed == release.Version
                   && File.ReadAllBytes(envelope).SequenceEqual(release.Envelope))
                    return exe;
            }
            catch { }
        }
        return null;
    }

    /// <summary>
    /// Verifies each stored envelope again with the key and keeps the highest version above the
    /// running one that FindInstalled confirms; a newer folder that fails that check does not
    /// replace an earlier selection.
    /// </summary>
    static string? CachedNewer(RSA key)
    {
        if (!Directory.Exists(Versions)) return null;
        Release? selected = null;
        string? selectedExe = null;
        foreach (var dir in Directory.EnumerateDirectories(Versions, "v*"))
        {
            try
            {
                var envelopePath = System.IO.Path.Combine(dir, "release.signed.json");
                var envelope = new FileInfo(envelopePath);
                if (!envelope.Exists || envelope.Length > 128 * 1024) continue;
                var release = Verify(File.ReadAllBytes(envelope.FullName), key);
                if (release.Version <= CurrentVersion || (selected is not null && release.Version <= selected.Version)) continue;
                var exe = FindInstalled(release);
                if (exe is not null) { selected = release; selectedExe = exe; }
            }
            catch { }
        }
        return selectedExe;
    }

    static async Task Download(Release release, string zip, IProgress<UpdateProgress> progress)
    {
        using var client = Client();
        using var timeout = new CancellationTokenSource(TimeSpan.FromMinutes(12));
        using var response = await client.GetAsync(RootUrl + release.Package, HttpCompletionOption.ResponseHeadersRead, timeout.Token).ConfigureAwait(false);
        CheckResponse(response, manifest: false);
        // A Content-Length header, when sent, must equal the signed size; without one, the size is
        // enforced while reading.
        if (response.Content.Headers.ContentLength is { } length && length != release.Bytes) throw new InvalidDataException("Unexpected download size.");
        using var input = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
        // CreateNew makes the write fail rather than reuse an existing file; the per-run id in the
        // path keeps it new.
        using var output = new FileStream(zip, FileMode.CreateNew, FileAccess.Write, FileShare.None, 128 * 1024, true);
        using var sha = IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
        var buffer = new byte[128 * 1024];
        long total = 0;
        int last = -1;
        int read;
        while ((read = await input.ReadAsync(buffer, 0, buffer.Length, timeout.Token).ConfigureAwait(false)) != 0)
        {
            total += read;
            // Reading stops as soon as more bytes arrive than the signed size.
            if (total > release.Bytes) throw new InvalidDataException("Download exceeded signed size.");
            sha.AppendData(buffer, 0, read);
            await output.WriteAsync(buffer, 0, read, timeout.Token).ConfigureAwait(false);
            // Progress is reported only when the whole percent changes; for example, 50 MB of 200
            // MB gives 25.
            var percent = (int)(total * 100 / release.Bytes);
            if (percent != last) { last = percent; progress.Report(new UpdateProgress("Downloading update", $"Version {release.Version} • {total / 1048576.0:0.0} of {release.Bytes / 1048576.0:0.0} MB", percent)); }
        }
        // A short download and a wrong hash are both caught here, once the stream has ended.
        if (total != release.Bytes || BitConverter.ToString(sha.GetHashAndReset()).Replace("-", "") != release.Hash) throw new InvalidDataException("Downloaded update failed integrity verification.");
    }

    static void Extract(string zip, string stage, IProgress<UpdateProgress> progress)
    {
        using var archive = ZipFile.OpenRead(zip);
        if (archive.Entries.Count > 20000) throw new InvalidDataException("Too many package entries.");
        long total = 0;
        var count = 0;
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var full = System.IO.Path.GetFullPath(stage) + System.IO.Path.DirectorySeparatorChar;
        foreach (var entry in archive.Entries)
        {
            // Backslashes are turned into slashes so that Windows-style separators pass through
            // the same segment checks.
            var name = entry.FullName.Replace('\\', '/');
            var parts = name.TrimEnd('/').Split('/');
            // Rejects empty segments (a leading or doubled slash), dot segments, a trailing dot or
            // space, invalid characters, and device names before the first dot, such as nul.txt or
            // COM1.dll.
            if (parts.Any(p => p.Length == 0 || p == "." || p == ".." || p.EndsWith(".", StringComparison.Ordinal) || p.EndsWith(" ", StringComparison.Ordinal) || p.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 || Regex.IsMatch(p.Split('.')[0], @"^(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])$", RegexOptions.IgnoreCase))) throw new InvalidDataException("Unsafe package path.");
            var target = System.IO.Path.GetFullPath(System.IO.Path.Combine(stage, name));
            // The separator appended to full stops a sibling like stage-x from passing the prefix
            // test, and the case-insensitive set rejects names that differ only by case or a
            // trailing slash.
            if (!target.StartsWith(full, StringComparison.OrdinalIgnoreCase) || !seen.Add(target.TrimEnd(System.IO.Path.DirectorySeparatorChar))) throw new InvalidDataException("Duplicate or unsafe package path.");
            const int unixSymbolicLink = 0xA000;
            const int windowsReparsePoint = 0x400;
            // The upper 16 bits of ExternalAttributes carry the Unix mode and the low bits carry
            // DOS attributes, so both kinds of link are checked.
            if (((entry.ExternalAttributes >> 16) & 0xF000) == unixSymbolicLink || ((entry.ExternalAttributes & windowsReparsePoint) != 0))
                throw new InvalidDataException("Linked package files are not allowed.");
            // checked turns an overflow of declared lengths into an OverflowException, which
            // Explain reports as UNEXPECTED.
            total = checked(total + entry.Length);
            if (total > MaxExpanded) throw new InvalidDataException("Expanded package too large.");
            if (name.EndsWith("/", StringComparison.Ordinal)) Directory.CreateDirectory(target);
            else { Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target)!); entry.ExtractToFile(target); }
            // Progress is reported every 20 entries, as a share of the entry count.
            if (++count % 20 == 0) progress.Report(new UpdateProgress("Installing update", "Preparing a separate application folder…", count * 100.0 / archive.Entries.Count));
        }
    }

    /// <summary>
    /// Creates the Start menu shortcut as a best effort through late-bound WScript.Shell COM;
    /// failures are only logged, and both COM objects are released in finally.
    /// </summary>
    static void Shortcut(string exe)
    {
        dynamic? shell = null;
        dynamic? link = null;
        try
        {
            var shellType = Type.GetTypeFromProgID("WScript.Shell");
            if (shellType is null) return;
            shell = Activator.CreateInstance(shellType);
            if (shell is null) return;
            var programs = Environment.GetFolderPath(Environment.SpecialFolder.Programs);
            Directory.CreateDirectory(programs);
            link = shell.CreateShortcut(System.IO.Path.Combine(programs, "TALRENO Workforce (Automatic Updates).lnk"));
            if (link is null) return;
            link.TargetPath = exe;
            link.WorkingDirectory = System.IO.Path.GetDirectoryName(exe);
            link.Description = "TALRENO Workforce";
            link.Save();
        }
        catch { Log("Could not create optional Start menu shortcut."); }
        finally
        {
            if (link is not null && Marshal.IsComObject(link)) Marshal.FinalReleaseComObject(link);
            if (shell is not null && Marshal.IsComObject(shell)) Marshal.FinalReleaseComObject(shell);
        }
    }

    static bool Launch(string exe)
    {
        // UseShellExecute is false so that the edited Environment dictionary is used, and
        // variables starting with ClickOnce_ are removed so the new process does not inherit them.
        var info = new ProcessStartInfo(exe) { UseShellExecute = false, WorkingDirectory = System.IO.Path.GetDirectoryName(exe)! };
        foreach (var key in info.Environment.Keys.Where(k => k.StartsWith("ClickOnce_", StringComparison.OrdinalIgnoreCase)).ToArray())
            info.Environment.Remove(key);
        using var process = Process.Start(info);
        if (process is null) return false;
        // The shortcut is written only after the process has started, so it points at an
        // executable that actually launched.
        Shortcut(exe);
        return true;
    }

    /// <summary>
    /// Returns true only when a different executable was started; a false result always means the
    /// current process should continue.
    /// </summary>
    internal static async Task<bool> RunAsync(IProgress<UpdateProgress> progress)
    {
        string? stage = null;
        string? zip = null;
        try
        {
            // The skip needs both an attached debugger and the variable set to 1.
            if (Debugger.IsAttached && Environment.GetEnvironmentVariable("TALRENO_SKIP_UPDATE_FOR_DEVELOPMENT") == "1")
            {
                LastStatus = "Startup update skipped by development configuration.";
                return false;
            }
            using var key = Publisher();
            progress.Report(new UpdateProgress("Checking for updates", "Connecting to the application update service…"));
            Directory.CreateDirectory(Versions);
            // The exclusive lock file serializes installs, so a second instance gets an
            // IOException, reported as LOCAL_IO. The lock is released before every Launch.
            using var gate = new FileStream(System.IO.Path.Combine(Root, "install.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
            Release release;
            try
            {
                release = await GetRelease(key).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                Log("Startup manifest check failed: " + Explain(ex));
                // When the service is unreachable, a newer verified install already in Versions is
                // still launched; otherwise the error is rethrown to the outer catch.
                var cached = CachedNewer(key);
                if (cached is not null)
                {
                    gate.Dispose();
                    return Launch(cached);
                }
                throw;
            }
            var cachedNewer = CachedNewer(key);
            if (cachedNewer is not null && Version.TryParse(FileVersionInfo.GetVersionInfo(cachedNewer).FileVersion, out var ready) && ready >= release.Version)
            { gate.Dispose(); return Launch(cachedNewer); }
            if (release.Version <= CurrentVersion) { LastStatus="Startup check completed. Workforce is up to date."; progress.Report(new UpdateProgress("Workforce is up to date", "Opening your workspace…", 100)); return false; }
            var installed = FindInstalled(release);
            if (installed is not null) { gate.Dispose(); return Launch(installed); }
            // One id names the staging folder, the zip and the final folder, so concurrent or
            // leftover runs never share paths.
            var id = Guid.NewGuid().ToString("N");
            stage = System.IO.Path.Combine(Root, "staging-" + id);
            zip = System.IO.Path.Combine(Root, "download-" + id + ".zip");
            Directory.CreateDirectory(stage);
            await Download(release, zip, progress).ConfigureAwait(false);
            progress.Report(new UpdateProgress("Verifying release", "Signature and download integrity verified.", 100));
            await Task.Run(() => Extract(zip, stage, progress)).ConfigureAwait(false);
            var exe = System.IO.Path.Combine(stage, ExeName);
            if (!File.Exists(exe) || !File.Exists(System.IO.Path.Combine(stage, "TALRENO.Workforce.Legacy.dll")) || !File.Exists(System.IO.Path.Combine(stage, "Data", "schema.sql")) || !File.Exists(System.IO.Path.Combine(stage, "Data", "lookup-v4.sql")) || !Version.TryParse(FileVersionInfo.GetVersionInfo(exe).FileVersion, out var actual) || actual != release.Version) throw new InvalidDataException("Application files or version did not match the release.");
            // The envelope is written before the move, so a folder never appears under Versions
            // without it.
            File.WriteAllBytes(System.IO.Path.Combine(stage, "release.signed.json"), release.Envelope);
            var final = System.IO.Path.Combine(Versions, $"v{release.Version}-{release.Hash}-{id}");
            // Both paths are under Root; clearing stage afterwards stops finally from deleting the
            // installed folder.
            Directory.Move(stage, final);
            stage = null;
            progress.Report(new UpdateProgress("Update installed", "Opening the new version automatically…", 100));
            gate.Dispose();
            // If launching fails, the moved folder stays in Versions, where FindInstalled can find
            // it on a later run.
            if (!Launch(System.IO.Path.Combine(final, ExeName))) throw new InvalidOperationException("Could not launch updated application.");
            LastStatus = $"Installed version {release.Version}."; Log($"Started verified release {release.Version}.");
            return true;
        }
        catch (Exception ex)
        {
            LastStatus = Explain(ex);
            Log("Startup update failed: " + LastStatus);
            progress.Report(new UpdateProgress("Continuing with installed version", "Update unavailable. Your existing application and records remain unchanged."));
            return false;
        }
        finally
        {
            // The zip is always removed, and the staging folder only if it was never moved;
            // cleanup errors are ignored.
            try { if (zip is not null) File.Delete(zip); } catch { }
            try { if (stage is not null && Directory.Exists(stage)) Directory.Delete(stage, true); } catch { }
        }
    }
}
