/*
 * Takes Type objects apart and rebuilds them around their array, by-ref and pointer wrappers.
 * BuildModifierList walks a type from the outside in, and ParseModifierSuffixes walks a type name
 * by stripping suffixes from its end; each pushes one value per wrapper, with a kind code in bke
 * (0 by-ref, 1 array, 2 pointer) and the array rank in bkf. ApplyModifiers pops those values onto
 * a bare element type and wraps it once for each value to rebuild a wrapped type.
 */
using System;
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using Scripting;
using Extensibility;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using System.Data.SQLite;
using System.Runtime.InteropServices.ComTypes;
using System.Security;

internal static class TypeUtil
    {
        /// <summary>
        /// Recurses through every by-ref, array and pointer layer, so int[][]&amp; reduces to int;
        /// a type with none of these layers is returned unchanged.
        /// </summary>
        public static Type GetBaseElementType(Type b)
        {
            if (b.IsByRef || b.IsArray || b.IsPointer)
            {
                return GetBaseElementType(b.GetElementType());
            }
            return b;
        }

        /// <summary>
        /// Removes at most one layer and never from arrays: int* and int&amp; both give int, int**
        /// gives int*, and int[] is returned as it is.
        /// </summary>
        public static Type UnwrapElementType(Type b)
        {
            if (b.HasElementType && !b.IsArray)
            {
                b = b.GetElementType();
            }
            return b;
        }

        public static ReverseStack<gx> BuildModifierList(Type b)
        {
            ReverseStack<gx> e = new ReverseStack<gx>();
            // Moves inward through GetElementType and stops at the first type that is neither
            // array, by-ref nor pointer; for int[,]& it pushes a by-ref value (0, 0) and then an
            // array value (1, 2).
            for (Type t = b; ; t = t.GetElementType())
            {
                gx m = default(gx);
                if (t.IsArray)
                {
                    m.bke = 1;
                    m.bkf = t.GetArrayRank();
                    e.Push(m);
                    continue;
                }

                if (t.IsByRef)
                {
                    m.bke = 0;
                    m.bkf = 0;
                    e.Push(m);
                    continue;
                }

                if (t.IsPointer)
                {
                    m.bke = 2;
                    m.bkf = 0;
                    e.Push(m);
                    continue;
                }

                break;
            }
            return e;
        }

        /// <summary>
        /// Works from the right end of the name, removing one recognized suffix per pass until none
        /// of the four endings matches; the endings are compared ordinally, and each match pushes
        /// the kind and rank it stands for.
        /// </summary>
        public static ReverseStack<gx> ParseModifierSuffixes(string b)
        {
            int n;
            ReverseStack<gx> p = new ReverseStack<gx>();
            string text = b;
            while (true)
            {
                gx s = default(gx);
                if (text.EndsWith(StringTable.bir(523254740), StringComparison.Ordinal))
                {
                    s.bke = 0;
                    s.bkf = 0;
                    p.Push(s);
                    text = text.Substring(0, text.Length - 1);
                    continue;
                }

                if (text.EndsWith(StringTable.bir(523254732), StringComparison.Ordinal))
                {
                    s.bke = 2;
                    s.bkf = 0;
                    p.Push(s);
                    text = text.Substring(0, text.Length - 1);
                    continue;
                }

                if (text.EndsWith(StringTable.bir(523254724), StringComparison.Ordinal))
                {
                    s.bke = 1;
                    s.bkf = 1;
                    p.Push(s);
                    text = text.Substring(0, text.Length - 2);
                    continue;
                }

                if (text.EndsWith(StringTable.bir(523254781), StringComparison.Ordinal))
                {
                    // Scans leftward from the character just before the final one: each comma
                    // raises the rank, the first '[' records its position and ends the loop by
                    // setting n to -1, and any other character throws InvalidOperationException.
                    int num = 1;
                    int num2 = -1;
                    for (n = text.Length - 2; n >= 0; n--)
                    {
                        switch (text[n])
                        {
                            case ',':
                                {
                                    num++;
                                    break;
                                }
                            case '[':
                                {
                                    num2 = n;
                                    n = -1;
                                    break;
                                }
                            default:
                                {
                                    throw new InvalidOperationException(StringTable.bir(523254774));
                                }
                        }
                    }
                    // Reached when the scan finds no '[', for instance when the matched ending is
                    // the whole remaining text, which throws a second InvalidOperationException.
                    if (num2 < 0)
                    {
                        throw new InvalidOperationException(StringTable.bir(523254756));
                    }
                    // When the last character is preceded by two commas and a '[', the rank is 3
                    // and the text is cut just before the '['.
                    text = text.Substring(0, num2);
                    s.bke = 1;
                    s.bkf = num;
                    p.Push(s);
                    continue;
                }

                break;
            }
            return p;
        }

        /// <summary>
        /// Pops values until the stack is empty, so the list passed in is consumed; kind codes
        /// other than 0, 1 and 2 are popped and skipped.
        /// </summary>
        public static Type ApplyModifiers(Type b, ReverseStack<gx> e)
        {
            Type text = b;
            while (e.Count > 0)
            {
                gx t = e.Pop();
                switch (t.bke)
                {
                    case 1:
                        {
                            // Rank 1 uses the parameterless MakeArrayType, which gives a
                            // single-dimension zero-based array; any other rank goes to
                            // MakeArrayType(rank).
                            if (t.bkf == 1)
                            {
                                text = text.MakeArrayType();
                                break;
                            }

                            text = text.MakeArrayType(t.bkf);
                            break;
                        }
                    case 0:
                        {
                            text = text.MakeByRefType();
                            break;
                        }
                    case 2:
                        {
                            text = text.MakePointerType();
                            break;
                        }
                }
            }
            return text;
        }
    }
