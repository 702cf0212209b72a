// Stand-in for Microsoft.International.Converters.PinYinConverter's ChineseChar: no pinyin
// dictionary is served, so a Chinese character's reading is given by its initial letter alone,
// found from the character's place in the GB2312 code table (sorted by pinyin), with tone 5.
using System;
using System.Text;

namespace Microsoft.International.Converters.PinYinConverter
{
    public class ChineseChar
    {
        static readonly Encoding gb2312 = Encoding.GetEncoding("gb2312");
        static readonly int[] starts = { 0xB0A1, 0xB0C5, 0xB2C1, 0xB4EE, 0xB6EA, 0xB7A2, 0xB8C1, 0xB9FE, 0xBBF7, 0xBFA6, 0xC0AC, 0xC2E8, 0xC4C3, 0xC5B6, 0xC5BE, 0xC6DA, 0xC8BB, 0xC8F6, 0xCBFA, 0xCDDA, 0xCEF4, 0xD1B9, 0xD4D1, 0xD7FA };
        const string letters = "ABCDEFGHJKLMNOPQRSTWXYZ";

        public ChineseChar(char ch)
        {
            if (!IsValidChar(ch)) throw new NotSupportedException("Not a Chinese character: " + ch);
            var b = gb2312.GetBytes(ch.ToString());
            int code = b.Length == 2 ? b[0] << 8 | b[1] : 0;
            int i = Array.FindLastIndex(starts, s => s <= code);
            Pinyins = new[] { i >= 0 && i < letters.Length ? letters[i] + "5" : null };
        }

        /// <summary>The readings, as upper-case pinyin with the tone digit last.</summary>
        public string[] Pinyins { get; }

        public static bool IsValidChar(char ch) => ch >= '\u4e00' && ch <= '\u9fa5';
    }
}
