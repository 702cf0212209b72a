using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using Scripting;
using Extensibility;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.International.Converters.PinYinConverter;
using Microsoft.Win32;
using System.Data.SQLite;
using System.Runtime.InteropServices.ComTypes;
using System.Security;

internal sealed class PinyinConverter2
    {
        internal static PinyinConverter2.PinyinResult ConvertToPinyinSegments(string b)
        {
            PinyinConverter2.PinyinResult e = new PinyinConverter2.PinyinResult();
            Dictionary<int, List<string>> aab = new Dictionary<int, List<string>>();
            char[] array = b.ToCharArray();
            for (int i = 0; i < array.Length; i++)
            {
                List<string> gt = new List<string>(0);
                char c = array[i];
                if (ChineseChar.IsValidChar(c))
                {
                    gt = (from a in new ChineseChar(c).Pinyins
                          where a != null && a.Length > 0
                          select a).ToList<string>();
                    gt = gt.ConvertAll<string>((string a) => a.Substring(0, a.Length - 1));
                }
                else
                {
                    gt.Add(c.ToString());
                }
                gt = (from a in gt
                      where a.Length > 0
                      select a).Distinct<string>().ToList<string>();
                if (CollectionUtils.HasElements<string>(gt))
                {
                    aab[i] = gt;
                }
            }
            foreach (KeyValuePair<int, List<string>> current in aab)
            {
                List<string> fullData = current.Value;
                if (e.GetFullPinyins().Count <= 0)
                {
                    e.SetFullPinyins(fullData);
                    e.SetAbbreviations((from a in fullData.ConvertAll<string>((string aaa) => aaa.Substring(0, 1))
                           select a).Distinct<string>().ToList<string>());
                }
                else
                {
                    List<string> list = new List<string>();
                    foreach (string area1 in e.GetFullPinyins())
                    {
                        list.AddRange(from area2 in fullData
                                      select area1 + area2);
                    }
                    list = (from a in list
                            select a).Distinct<string>().ToList<string>();
                    e.SetFullPinyins(list);
                    List<string> list2 = new List<string>();
                    foreach (string area3 in e.GetAbbreviations())
                    {
                        list2.AddRange(from area2 in fullData
                                       select area3 + area2.Substring(0, 1));
                    }
                    list2 = (from a in list2
                             select a).Distinct<string>().ToList<string>();
                    e.SetAbbreviations(list2);
                }
            }
            return e;
        }

        internal sealed class PinyinResult
        {
            private List<string> fullPinyins;
            private List<string> abbreviations;
            internal List<string> GetFullPinyins()
            {
                return this.fullPinyins;
            }
            internal void SetFullPinyins(List<string> b)
            {
                this.fullPinyins = b;
            }
            internal List<string> GetAbbreviations()
            {
                return this.abbreviations;
            }
            internal void SetAbbreviations(List<string> b)
            {
                this.abbreviations = b;
            }
            internal PinyinResult()
            {
                this.SetFullPinyins(new List<string>(0));
                this.SetAbbreviations(new List<string>(0));
            }
        }
    }
