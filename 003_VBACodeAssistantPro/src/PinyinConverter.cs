/*
 * Expands a string into every combination of its characters' pinyin readings, plus the matching
 * first-letter abbreviations. Each character first gets a deduplicated list of readings: a Chinese
 * character takes its readings from the Microsoft pinyin converter library with the final tone
 * number removed, and any other character stands for itself. The lists are then combined from left
 * to right as a Cartesian product, so the number of full results is the product of the
 * per-character counts after deduplication.
 */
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

internal static partial class PinyinConverter
    {
        internal static PinyinConverter.PinyinResult ConvertToPinyinSegments(string text)
        {
            PinyinConverter.PinyinResult result = new PinyinConverter.PinyinResult();
            // Keyed by character position; positions whose list ends up empty are left out and add
            // nothing to the combinations.
            Dictionary<int, List<string>> readings = new Dictionary<int, List<string>>();
            char[] array = text.ToCharArray();
            for (int i = 0; i < array.Length; i++)
            {
                List<string> pinyins = new List<string>(0);
                char c = array[i];
                if (ChineseChar.IsValidChar(c))
                {
                    pinyins = (from a in new ChineseChar(c).Pinyins
                          where a != null && a.Length > 0
                          select a).ToList<string>();
                    // Removing the last character, the tone number, makes readings that differ
                    // only in tone equal so the Distinct below merges them; ZHONG1 and ZHONG4 both
                    // become ZHONG.
                    pinyins = pinyins.ConvertAll<string>((string a) => a.Substring(0, a.Length - 1));
                }
                else
                {
                    pinyins.Add(c.ToString());
                }
                pinyins = (from a in pinyins
                      where a.Length > 0
                      select a).Distinct<string>().ToList<string>();
                if (CollectionUtils.HasElements<string>(pinyins))
                {
                    readings[i] = pinyins;
                }
            }
            // The first stored position seeds both lists; each later position extends every
            // existing prefix with every one of its readings.
            foreach (KeyValuePair<int, List<string>> current in readings)
            {
                List<string> fullData = current.Value;
                // Each stored list is non-empty, so the count is zero only before the first
                // position has been handled.
                if (result.GetFullPinyins().Count <= 0)
                {
                    result.SetFullPinyins(fullData);
                    // Abbreviations keep only the first letter of each reading, deduplicated, so
                    // readings that share an initial collapse into one entry.
                    result.SetAbbreviations((from a in fullData.ConvertAll<string>((string pinyin) => pinyin.Substring(0, 1))
                           select a).Distinct<string>().ToList<string>());
                }
                else
                {
                    // With prefixes {A, B} and readings {X, Y}, the new list is AX, AY, BX, BY;
                    // Distinct then drops any prefix-reading pairs that join into the same text.
                    List<string> list = new List<string>();
                    foreach (string area1 in result.GetFullPinyins())
                    {
                        list.AddRange(from area2 in fullData
                                      select area1 + area2);
                    }
                    list = (from a in list
                            select a).Distinct<string>().ToList<string>();
                    result.SetFullPinyins(list);
                    List<string> list2 = new List<string>();
                    foreach (string area3 in result.GetAbbreviations())
                    {
                        list2.AddRange(from area2 in fullData
                                       select area3 + area2.Substring(0, 1));
                    }
                    list2 = (from a in list2
                             select a).Distinct<string>().ToList<string>();
                    result.SetAbbreviations(list2);
                }
            }
            // Empty input, or input where no character yields a reading, returns the two empty
            // lists created by the constructor.
            return result;
        }

        internal sealed class PinyinResult
        {
            private List<string> fullPinyins;
            private List<string> abbreviations;
            internal List<string> GetFullPinyins()
            {
                return this.fullPinyins;
            }
            internal void SetFullPinyins(List<string> value)
            {
                this.fullPinyins = value;
            }
            internal List<string> GetAbbreviations()
            {
                return this.abbreviations;
            }
            internal void SetAbbreviations(List<string> value)
            {
                this.abbreviations = value;
            }
            internal PinyinResult()
            {
                this.SetFullPinyins(new List<string>(0));
                this.SetAbbreviations(new List<string>(0));
            }
        }
    }
