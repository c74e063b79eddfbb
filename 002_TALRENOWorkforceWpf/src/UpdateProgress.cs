/*
 * Carries one self-update step as a stage, detail text and optional percentage.
 */
using System.IO.Compression;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.Json;

namespace TALRENO.Workforce.Wpf;

internal sealed record UpdateProgress(string Stage, string Detail, double? Percent = null);
