using System.IO;
using VBACodeAssistantPro;

/// <summary>
/// The add-in's one context: its settings over the INI file, the workbook-side settings, and the
/// add-in instance that hosts the hooks.
/// </summary>
internal sealed class AppContext
{
    private static AppContext instance;

    /// <summary>The INI file, read once; AppSettings and VBAWSettings read and write through it.</summary>
    internal static readonly SharpConfig.Configuration IniConfig = File.Exists(AppConstants.INIFullName)
        ? SharpConfig.Configuration.LoadFromFile(AppConstants.INIFullName)
        : new SharpConfig.Configuration();

    private AppContext()
    {
        Settings = new AppSettings();
        VBAWSettings = new VBAWSettings();
    }

    internal static AppContext GetInstance() => instance ?? (instance = new AppContext());

    internal AppSettings Settings { get; }

    internal VBAWSettings VBAWSettings { get; }

    /// <summary>The loaded add-in, whose mouse hook the tool window pauses.</summary>
    internal Connect addInActivehost => Connect.instance;

    /// <summary>Writes every setting to the INI file.</summary>
    internal void Save()
    {
        VBAWSettings.Store();
        IniConfig.SaveToFile(AppConstants.INIFullName);
    }
}

/// <summary>The settings of the add-in's start and workbook use, in the INI file's VBAW section.</summary>
internal sealed class VBAWSettings
{
    private const string Section = "VBAW";

    internal VBAWSettings()
    {
        DBAutoUpdate = new Setting<bool>("DBAutoUpdate", false);
        ShowToolWindow = new Setting<bool>("ShowToolWindow", false);
        MiddleClickMenu = new Setting<bool>("MiddleClickMenu", true);
        SerialNumber = new Setting<string>("SerialNumber", string.Empty).Value;
    }

    internal Setting<bool> DBAutoUpdate { get; }

    internal Setting<bool> ShowToolWindow { get; }

    internal Setting<bool> MiddleClickMenu { get; }

    internal string SerialNumber { get; set; }

    internal void Store()
    {
        AppContext.IniConfig[Section]["SerialNumber"].StringValue = SerialNumber ?? string.Empty;
    }

    /// <summary>One entry: a missing key is written with its default.</summary>
    internal sealed class Setting<T>
    {
        private readonly string key;

        internal Setting(string key, T defaultValue)
        {
            this.key = key;
            if (!AppContext.IniConfig.Contains(Section, key))
            {
                Value = defaultValue;
                AppContext.IniConfig.SaveToFile(AppConstants.INIFullName);
            }
        }

        internal T Value
        {
            get => (T)System.Convert.ChangeType(AppContext.IniConfig[Section][key].StringValue, typeof(T));
            set => AppContext.IniConfig[Section][key].StringValue = System.Convert.ToString(value);
        }
    }
}
