using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using VBACodeAssistantPro;
using ModuleInfo = ProjectState.ModuleInfo;

internal sealed class SourceAnalyzer
{
    private string sourceCode;

    private string projectCode;

    internal string CleanedCode;

    private string declarationCode;

    internal Dictionary<string, VBEHelper.ProcInfo> Procedures;

    internal Dictionary<string, string> ResultMap;

    private Dictionary<string, string> excludedNames = new Dictionary<string, string>();

    private Dictionary<string, string> aliasMap = new Dictionary<string, string>();

    private List<string> transformedParts;

    private CodeContext context;

    internal E8VBAParser.ASTVBA Ast;

    internal SourceAnalyzer(string code)
    {
        this.sourceCode = code;
        this.Analyze();
    }

    internal SourceAnalyzer(CodeContext codeContext, bool stringOption, bool b预处理)
    {
        Ast = new E8VBAParser.ASTVBA(stringOption, b预处理);
        this.context = codeContext;
        this.context.Parser = Ast;
        this.sourceCode = this.Ast.AST预处理(this.context.Code);
        this.Analyze();
    }

    internal SourceAnalyzer(CodeContext codeContext)
    {
        this.context = codeContext;
        this.sourceCode = this.context.Code;
        this.Analyze();
    }

    internal bool IsSpecialModule()
    {
        if (this.context.ComponentType != 100)
        {
            return false;
        }
        if (this.context.ComponentName == StringTable.GetString(523286196))
        {
            return false;
        }
        return true;
    }

    private void CollectAliases(string code)
    {
        foreach (string text in CompressorSettings.JoinMatches(code, StringTable.GetString(523286183), StringTable.GetString(523260903), false).Split(new char[]
        {
            '\r'
        }))
        {
            this.aliasMap.Add(text.Trim().ToLower(), text.Trim());
        }
    }

    private void AddExcludedNames(string names)
    {
        if (names == null)
        {
            return;
        }
        string[] array = names.Split(new char[]
        {
            ','
        });
        for (int i = 1; i < array.Length; i++)
        {
            string name = array[i];
            this.excludedNames.Add(name, name);
        }
    }

    private void Analyze()
    {
        try
        {
            CompressorSettings.Initialize();
            this.PrepareCode();
            this.BuildResultMap();
            this.TransformParts();
            this.RunTransformation();
            this.CleanedCode = Regex.Replace(this.CleanedCode, StringTable.GetString(523286016), string.Empty);
        }
        catch (Exception ex)
        {
            MessageBox.Show(StringTable.GetString(523286070) + ex.Message);
        }
    }

    private void PrepareCode()
    {
        this.CleanedCode = VBEHelper.多行去注释(this.sourceCode);
        this.declarationCode = Regex.Replace(this.CleanedCode, StringTable.GetString(523260067), StringTable.GetString(523286463));
        this.declarationCode = Regex.Replace(this.declarationCode, StringTable.GetString(523288042), StringTable.GetString(523251011));
        this.CollectAliases(this.declarationCode);
        this.declarationCode = Regex.Replace(this.declarationCode, StringTable.GetString(523286087), StringTable.GetString(523251011));
        this.declarationCode = Regex.Replace(this.declarationCode, StringTable.GetString(523286122), string.Empty);
        this.declarationCode = Regex.Replace(this.declarationCode, StringTable.GetString(523285911), string.Empty);
        this.CleanedCode = Regex.Replace(this.CleanedCode, StringTable.GetString(523288042), StringTable.GetString(523251011));
        this.CleanedCode = Regex.Replace(this.CleanedCode, StringTable.GetString(523287833), StringTable.GetString(523249540));
    }

    private string CleanCode(string code)
    {
        return Regex.Replace(Regex.Replace(VBEHelper.多行去注释(code), StringTable.GetString(523288042), StringTable.GetString(523251011)), StringTable.GetString(523287833), StringTable.GetString(523249540));
    }

    private string ExtractStrings(string code)
    {
        string text = Regex.Replace(code, StringTable.GetString(523285889), string.Empty, RegexOptions.IgnoreCase);
        if (text == string.Empty)
        {
            return string.Empty;
        }
        text = Regex.Replace(text, StringTable.GetString(523285958), StringTable.GetString(523286005));
        return text;
    }

    private void BuildResultMap()
    {
        string text = this.context.ProjectCode;
        this.projectCode = this.CleanCode(text);
        string declarations = this.declarationCode;
        if (this.Ast.b字符串)
        {
            declarations += this.Ast.DecodeFun;
        }
        string text2 = CompressorSettings.JoinMatches(declarations, StringTable.GetString(523285999), StringTable.GetString(523249540), false);
        text2 = this.CleanCode(text2);
        if (CompressorSettings.IncludeStrings)
        {
            text2 = this.ExtractStrings(text2);
        }
        else
        {
            text2 = string.Empty;
        }
        text = Regex.Replace(this.projectCode, StringTable.GetString(523286087), StringTable.GetString(523251011));
        text = Regex.Replace(text, StringTable.GetString(523285796), StringTable.GetString(523241881));
        MatchCollection matchCollection = Regex.Matches(Regex.Replace(Regex.Replace(Regex.Replace(CompressorSettings.JoinMatches(Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(text + StringTable.GetString(523249540) + text2, StringTable.GetString(523286122), string.Empty), StringTable.GetString(523285846), string.Empty), StringTable.GetString(523285876), string.Empty), StringTable.GetString(523285861), StringTable.GetString(523241881)), StringTable.GetString(523285649), StringTable.GetString(523241881)), StringTable.GetString(523287918), StringTable.GetString(523251011)), StringTable.GetString(523285634), StringTable.GetString(523249540), false), StringTable.GetString(523241881), StringTable.GetString(523285181)), StringTable.GetString(523285414), StringTable.GetString(523251011)), StringTable.GetString(523285697), StringTable.GetString(523251011)), StringTable.GetString(523285583));
        Dictionary<string, string> resultMap = new Dictionary<string, string>();
        Dictionary<string, string> dictionary = new Dictionary<string, string>();
        foreach (Match match in matchCollection)
        {
            string text3 = CompressorSettings.JoinMatches(match.Value, StringTable.GetString(523283351), StringTable.GetString(523241881), false);
            string text4 = CompressorSettings.JoinMatches(match.Value, StringTable.GetString(523283333), StringTable.GetString(523241881), false).Trim();
            if (text3 != string.Empty)
            {
                text4 = text4.Substring(0, text4.Length - 1);
                if (!dictionary.ContainsKey(text4.ToLower()))
                {
                    dictionary.Add(text4.ToLower(), text4);
                }
                else
                {
                    text4 = dictionary[text4.ToLower()];
                }
                if (this.aliasMap.ContainsKey(text4.ToLower()))
                {
                    try
                    {
                        resultMap.Add(match.Value, resultMap[this.aliasMap[text4.ToLower()]] + text3);
                    }
                    catch (Exception)
                    {
                    }
                }
                else if (!this.context.ReservedNames.ContainsKey(text4) && !this.IsSpecialModule())
                {
                    resultMap.Add(match.Value, CompressorSettings.NamePool[0]);
                }
            }
            else if (!resultMap.ContainsKey(match.Value))
            {
                resultMap.Add(match.Value, CompressorSettings.NamePool[0]);
            }
            CompressorSettings.NamePool.RemoveAt(0);
        }
        this.ResultMap = resultMap;
    }

    private void TransformParts()
    {
        string text = Regex.Replace(this.CleanedCode, StringTable.GetString(523286122), string.Empty);
        List<string> list = new List<string>();
        if (this.context.Kind != ModuleInfo.ModuleKind.UserForm)
        {
            foreach (string current in this.context.CodeParts)
            {
                list.Add(this.Ast.AST预处理(current));
            }
        }
        else
        {
            list.Add(text);
        }
        if (this.Ast.b字符串)
        {
            list.Add(this.Ast.DecodeFun);
        }
        this.transformedParts = new List<string>();
        foreach (string current2 in list)
        {
            VbaCodeTransformer transformer = new VbaCodeTransformer(current2, this);
            this.transformedParts.Add(transformer.ProcessedText);
        }
    }

    private void RunTransformation()
    {
        object[] args = new object[1];
        args[0] = this;
        AssemblyMarker editor = AppResources.GetEditor();
        Stream stream = AppResources.GetResourceStream();
        editor.Execute(stream, "\\nu>'Bk_=6", args);
    }
}
