// Stand-in for E8VBAParser's ASTVBA, a VBA source pre-processor: it joins line continuations and,
// when asked, lifts string literals out of the code into a decoding function it hands back.
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace E8VBAParser
{
    public class ASTVBA
    {
        readonly bool liftStrings;

        public ASTVBA(bool stringOption, bool preprocess) { liftStrings = stringOption; }

        /// <summary>True when string literals were lifted out; DecodeFun then holds their function.</summary>
        public bool b字符串 { get; private set; }
        public string DecodeFun { get; private set; } = "";

        public string AST预处理(string code)
        {
            code = Regex.Replace(code ?? "", @" _\r?\n\s*", " ");
            if (!liftStrings) return code;
            var literals = new List<string>();
            code = Regex.Replace(code, "\"(?:[^\"\\r\\n]|\"\")*\"", m => { literals.Add(m.Value); return "S_(" + (literals.Count - 1) + ")"; });
            if (literals.Count == 0) return code;
            b字符串 = true;
            DecodeFun = "Private Function S_(ByVal i As Long) As String" + "\r\n    S_ = Choose(i + 1, " + string.Join(", ", literals) + ")\r\nEnd Function\r\n";
            return code;
        }
    }
}
