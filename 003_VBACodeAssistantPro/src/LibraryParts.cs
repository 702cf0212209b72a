using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using VBACodeAssistantPro;

/// <summary>The pinyin of a name, through the readings of each character.</summary>
internal static partial class PinyinConverter
{
    /// <summary>The first reading of the text: its initials, or the full pinyin.</summary>
    internal static string ToPinyin(string text, bool initials = false)
    {
        var result = PinyinConverter.ConvertToPinyinSegments(text ?? string.Empty);
        var readings = initials ? result.GetAbbreviations() : result.GetFullPinyins();
        return readings.FirstOrDefault() ?? string.Empty;
    }
}

/// <summary>The tool window's ways of matching a procedure name to the typed text.</summary>
internal static class PinyinExtensions
{
    /// <summary>VBA's Like, the typed text anywhere in the name, case ignored: * ? # and [ ] work as in VBA.</summary>
    internal static bool LookVBAStrMatch(this string name, string typed)
    {
        try
        {
            return LikeOperator.LikeString(name, "*" + typed + "*", CompareMethod.Text);
        }
        catch (ArgumentException)
        {
            return false;
        }
    }

    /// <summary>True when the initials of the name's Chinese characters hold the typed letters.</summary>
    internal static bool MatchChinese(this string name, string typed)
        => name.Any(ChineseCharacter) && name.ToPinyin().GetAbbreviations().Any(a => a.IndexOf(typed, StringComparison.OrdinalIgnoreCase) >= 0);

    internal static PinyinConverter.PinyinResult ToPinyin(this string name) => PinyinConverter.ConvertToPinyinSegments(name);

    /// <summary>True when a full reading of the name holds the typed letters.</summary>
    internal static bool Matchpinyin(this PinyinConverter.PinyinResult readings, string typed)
        => readings.GetFullPinyins().Any(p => p.IndexOf(typed, StringComparison.OrdinalIgnoreCase) >= 0);

    private static bool ChineseCharacter(char c) => c >= '\u4e00' && c <= '\u9fa5';
}

namespace VBACodeAssistantPro
{
    /// <summary>Creates a database table from a record class: a column per public property.</summary>
    internal static class ORMHelper
    {
        internal static void CreatDBTable<T>(string directory, string fileName, string tableName)
        {
            Directory.CreateDirectory(directory);
            var columns = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Select(p => p.Name == "ID" ? "ID INTEGER PRIMARY KEY AUTOINCREMENT" : p.Name + " " + ColumnType(p.PropertyType));
            using (var db = new SQLiteSugar.SqlSugarClient($"Data Source={Path.Combine(directory, fileName)};Version=3;"))
            {
                db.ExecuteCommand($"CREATE TABLE IF NOT EXISTS {tableName} ({string.Join(", ", columns)})");
            }
        }

        private static string ColumnType(Type type)
        {
            if (type == typeof(string)) return "TEXT";
            if (type == typeof(DateTime)) return "DATETIME";
            if (type == typeof(bool)) return "BOOLEAN";
            if (type.IsEnum || type == typeof(int) || type == typeof(long)) return "INTEGER";
            return "TEXT";
        }
    }
}

/// <summary>Encrypts short texts for the registry with AES, keyed by the given text.</summary>
internal static class AesStringCipher
{
    private static Aes Create(string key)
    {
        var aes = Aes.Create();
        using (var sha = SHA256.Create()) aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key ?? string.Empty));
        using (var md5 = MD5.Create()) aes.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(key ?? string.Empty));
        return aes;
    }

    internal static string EncryptString(string plainText, string key)
    {
        using (var aes = Create(key))
        using (var encryptor = aes.CreateEncryptor())
        {
            var bytes = Encoding.UTF8.GetBytes(plainText);
            return Convert.ToBase64String(encryptor.TransformFinalBlock(bytes, 0, bytes.Length));
        }
    }

    internal static string DecryptString(string cipherText, string key)
    {
        using (var aes = Create(key))
        using (var decryptor = aes.CreateDecryptor())
        {
            var bytes = Convert.FromBase64String(cipherText);
            return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 0, bytes.Length));
        }
    }
}

internal sealed partial class LicenseManager
{
    internal static partial class PathSettings
    {
        /// <summary>A path kept under the licence's registry key.</summary>
        internal static string bgm(string name)
        {
            using (var key = Registry.CurrentUser.OpenSubKey(RegistryPath ?? string.Empty))
            {
                return key?.GetValue(name) as string ?? string.Empty;
            }
        }

        internal static void bgm(string name, string value)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(RegistryPath ?? string.Empty))
            {
                key.SetValue(name, value, RegistryValueKind.String);
            }
        }
    }
}

internal sealed partial class LineNumberForm
{
    private sealed partial class MouseDownClosure
    {
        /// <summary>A click in the line box selects its number, ready to be typed over.</summary>
        public void Run()
        {
            var box = (TextBox)Sender;
            box.Focus();
            box.SelectAll();
        }
    }

    private sealed partial class MouseUpClosure
    {
        public void Run() => ((TextBox)Sender).SelectAll();
    }
}

/// <summary>The spreadsheet program that hosts the editor.</summary>
internal static class ExcelHost
{
    [System.Runtime.InteropServices.DllImport("user32.dll")]
    private static extern bool SetForegroundWindow(IntPtr hWnd);

    /// <summary>Brings the host's main window to the front.</summary>
    internal static void ActivateMainWindow()
    {
        IntPtr window = WIN32.WIN32API.FindWindowEx(IntPtr.Zero, IntPtr.Zero, "XLMAIN", null);
        WIN32.WIN32API.ShowWindow(window, WIN32.WIN32API.SW_RESTORE);
        SetForegroundWindow(window);
    }
}

/// <summary>A short notice that closes by itself.</summary>
internal static class FrmToolTip
{
    internal static void ShowMsg(string text) => SystemHelper.ShowTimedMessage(IntPtr.Zero, text, string.Empty, 0, 0, 1500);
}
