/*
 * Holds one user's appearance and layout choices, stores them as JSON under local application
 * data, and writes the chosen theme into the application-wide resource dictionary. Load and Save
 * name the file after the id and put it in a Training or a Preferences folder, so each mode keeps
 * its own settings. ApplyTheme replaces the shared brushes and the shadow effect by key, so
 * controls that use these keys as DynamicResource take on the new look.
 */
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace TALRENO.Workforce.Wpf;

/// <summary>
/// Per-user appearance and layout preferences. Nothing here synchronizes to other devices.
/// </summary>
public sealed class WorkspacePreferences
{
    public string Theme { get; set; } = "Agency purple";
    public bool Motion { get; set; } = true;
    public bool Glass { get; set; } = true;
    public bool Shadows { get; set; } = true;
    public bool CompactRail { get; set; }
    public bool CompactTiles { get; set; }
    public bool ShowWeek { get; set; } = true;
    public bool DenseInventory { get; set; }
    public string[] Pinned { get; set; } = [];
    public string StartPage { get; set; } = "Workspace home";
    public static string[] Themes => ["Agency purple", "Command navy", "Forest green", "High contrast light"];
    /// <summary>
    /// For id 42 with training false, the path ends in TALRENO\WorkforceWpf\Preferences\42.json.
    /// </summary>
    static string PathFor(long id, bool training) => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALRENO", "WorkforceWpf", training ? "Training" : "Preferences", id + ".json");

    public static WorkspacePreferences Load(long id, bool training)
    {
        try
        {
            var path = PathFor(id, training);
            // A missing file, a JSON null or any read or parse error gives the defaults.
            var r = File.Exists(path) ? System.Text.Json.JsonSerializer.Deserialize<WorkspacePreferences>(File.ReadAllText(path)) ?? new() : new();
            // A file whose Pinned is null gets an empty array, so callers can enumerate Pinned
            // without a null check.
            r.Pinned ??= [];
            return r;
        }
        catch { return new(); }
    }
    public void Save(long id, bool training)
    {
        var path = PathFor(id, training); Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        // The content is written to a .tmp file first and then moved over the target, so the old
        // file is replaced only once the new text is fully written.
        var tmp = path + ".tmp"; File.WriteAllText(tmp, System.Text.Json.JsonSerializer.Serialize(this)); if (File.Exists(path)) File.Replace(tmp, path, null); else File.Move(tmp, path);
    }
    static Color ColorOf(string hex) => (Color)ColorConverter.ConvertFromString(hex);
    public void ApplyTheme()
    {
        // Each palette has six colours: 0 accent, 1 dark accent, 2 tint, 3 and 4 the rail
        // gradient, 5 the canvas. An unknown theme name falls back to the purple palette.
        var c = Theme switch
        {
            "Command navy" => new[] { "#254E87", "#163455", "#E9F0FA", "#10223B", "#203D63", "#F0F4FA" },
            "Forest green" => new[] { "#246A56", "#174D3E", "#E8F5ED", "#142E27", "#254E40", "#F0F5F2" },
            "High contrast light" => new[] { "#38205F", "#27133F", "#EFE8FB", "#181120", "#312141", "#F7F6F9" },
            _ => new[] { "#6940AB", "#3A245B", "#F2ECFA", "#21162F", "#35204D", "#F3F1F7" }
        };
        var r = Application.Current.Resources;
        void Solid(string k, string v) => r[k] = new SolidColorBrush(ColorOf(v));
        Solid("Purple", c[0]); Solid("PurpleDark", c[1]); Solid("PurpleTint", c[2]); Solid("Canvas", c[5]);
        // High contrast light swaps in darker ink, muted and line colours.
        Solid("Ink", Theme == "High contrast light" ? "#120C19" : "#221B30"); Solid("Muted", Theme == "High contrast light" ? "#3D3547" : "#686177"); Solid("Line", Theme == "High contrast light" ? "#A59CAF" : "#E5E0EC");
        r["GlassSurface"] = Glass ? new LinearGradientBrush(ColorOf("#FEFFFFFF"), ColorOf("#EAF7F3FD"), 55) : new SolidColorBrush(Colors.White);
        r["GlossButton"] = Glass ? new LinearGradientBrush(ColorOf(c[0]), ColorOf(c[1]), 90D) : (Brush)new SolidColorBrush(ColorOf(c[0]));
        // With Glass on, the solid Canvas set above is overwritten by a gradient that ends in the
        // palette's canvas colour.
        if (Glass) r["Canvas"] = new LinearGradientBrush(ColorOf("#FAF9FD"), ColorOf(c[5]), 45);
        // The effect is always set. Its opacity is 0 when Shadows is off or the theme is High
        // contrast light.
        r["CardShadow"] = new DropShadowEffect { Color = ColorOf(c[1]), BlurRadius = 16, ShadowDepth = 3, Direction = 270, Opacity = Shadows && Theme != "High contrast light" ? .12 : 0, RenderingBias = RenderingBias.Performance };
        r["Rail"] = new LinearGradientBrush(ColorOf(c[3]), ColorOf(c[4]), 45);
        r["Hero"] = new LinearGradientBrush(ColorOf(c[1]), ColorOf(c[0]), 35);
    }
}
