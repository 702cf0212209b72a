// Stand-in for SharpConfig: an INI file of sections of key = value settings, read and written as text.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace SharpConfig
{
    public class Configuration
    {
        readonly List<Section> sections = new List<Section>();

        /// <summary>The section of that name; an absent one is added.</summary>
        public Section this[string name]
        {
            get
            {
                var section = sections.FirstOrDefault(s => s.Name == name);
                if (section == null) sections.Add(section = new Section(name));
                return section;
            }
        }

        public bool Contains(string sectionName, string settingName)
            => sections.Any(s => s.Name == sectionName && s.Contains(settingName));

        public static Configuration LoadFromFile(string filename)
        {
            var config = new Configuration();
            Section current = config[""];
            foreach (var raw in File.ReadAllLines(filename))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line[0] == ';' || line[0] == '#') continue;
                if (line[0] == '[' && line.EndsWith("]")) { current = config[line.Substring(1, line.Length - 2).Trim()]; continue; }
                int eq = line.IndexOf('=');
                if (eq > 0) current[line.Substring(0, eq).Trim()].StringValue = line.Substring(eq + 1).Trim();
            }
            return config;
        }

        public void SaveToFile(string filename)
        {
            var lines = new List<string>();
            foreach (var section in sections.Where(s => s.Count > 0))
            {
                if (section.Name.Length > 0) lines.Add("[" + section.Name + "]");
                lines.AddRange(section.Select(s => s.Name + "=" + s.StringValue));
                lines.Add("");
            }
            File.WriteAllLines(filename, lines);
        }
    }

    public class Section : IEnumerable<Setting>
    {
        readonly List<Setting> settings = new List<Setting>();
        internal Section(string name) { Name = name; }

        public string Name { get; }
        public int Count => settings.Count;
        public bool Contains(string name) => settings.Any(s => s.Name == name);

        /// <summary>The setting of that name; an absent one is added, empty.</summary>
        public Setting this[string name]
        {
            get
            {
                var setting = settings.FirstOrDefault(s => s.Name == name);
                if (setting == null) settings.Add(setting = new Setting(name));
                return setting;
            }
        }

        public IEnumerator<Setting> GetEnumerator() => settings.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Setting
    {
        internal Setting(string name) { Name = name; }

        public string Name { get; }
        public string StringValue { get; set; } = "";

        public bool BoolValue
        {
            get => bool.Parse(StringValue);
            set => StringValue = value.ToString();
        }

        public int IntValue
        {
            get => int.Parse(StringValue, CultureInfo.InvariantCulture);
            set => StringValue = value.ToString(CultureInfo.InvariantCulture);
        }

        public float FloatValue
        {
            get => float.Parse(StringValue, CultureInfo.InvariantCulture);
            set => StringValue = value.ToString(CultureInfo.InvariantCulture);
        }
    }
}
