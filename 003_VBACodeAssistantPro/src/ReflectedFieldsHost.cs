/*
 * Holds a fixed set of FieldValue objects, one per public readonly field. The constructor builds
 * each one from an integer and a small integer code. Enumerate hands out a FieldValueEnumerator
 * bound to this host. SortedTokens drains that sequence once, sorts it with the comparison from
 * the nested SortCache, and caches the array for every later call. The sorted flag is separate
 * state that only its own accessors touch in this class.
 */
using System;
using System.Collections.Generic;

internal sealed partial class ReflectedFieldsHost
{
	/// <summary>
	/// Each FieldValue is created once here and stored in a readonly field, so the references
	/// cannot change after construction. The assignment order does not follow the field numbers.
	/// SortedTokens does not depend on either order, because it sorts whatever Enumerate yields.
	/// </summary>
	public ReflectedFieldsHost()
	{
		// Most calls pass 2 as the second argument. Others pass values from 3 to 12 (for example
		// 12, 8, 11 or 5). No code in this class branches on that argument; it is simply handed to
		// FieldValue.
		Token115 = new FieldValue(-2096737610, 2);
		Token013 = new FieldValue(-1557746963, 2);
		Token157 = new FieldValue(-1400563995, 2);
		Token168 = new FieldValue(1906512745, 2);
		Token004 = new FieldValue(2134330960, 2);
		Token158 = new FieldValue(9525740, 2);
		Token107 = new FieldValue(-1745137487, 2);
		Token053 = new FieldValue(-1354602949, 2);
		Token176 = new FieldValue(-1889515278, 2);
		Token124 = new FieldValue(-174023771, 2);
		// A field given a second argument other than 2 is treated the same here as any other
		// field.
		Token202 = new FieldValue(1304431478, 12);
		Token143 = new FieldValue(-1565794718, 2);
		Token173 = new FieldValue(-636340102, 2);
		Token003 = new FieldValue(796094549, 2);
		Token200 = new FieldValue(1083851183, 2);
		Token213 = new FieldValue(-2056354398, 12);
		Token092 = new FieldValue(371892447, 2);
		Token183 = new FieldValue(-1807170636, 8);
		Token062 = new FieldValue(930253464, 10);
		Token126 = new FieldValue(-107725136, 2);
		Token199 = new FieldValue(-1378645430, 2);
		Token195 = new FieldValue(936218750, 2);
		Token023 = new FieldValue(1524644080, 5);
		Token201 = new FieldValue(1734458134, 2);
		Token040 = new FieldValue(-1128184244, 2);
		Token085 = new FieldValue(1905112867, 2);
		Token138 = new FieldValue(1142542583, 2);
		Token006 = new FieldValue(1871836001, 2);
		Token177 = new FieldValue(-1446051006, 2);
		Token100 = new FieldValue(1496739184, 2);
		Token174 = new FieldValue(256685245, 2);
		Token119 = new FieldValue(-944995115, 2);
		Token087 = new FieldValue(910574411, 12);
		Token153 = new FieldValue(138227488, 12);
		Token005 = new FieldValue(-1967972763, 12);
		Token109 = new FieldValue(571034206, 2);
		Token097 = new FieldValue(1917211967, 8);
		Token165 = new FieldValue(317791412, 2);
		Token017 = new FieldValue(1119820100, 12);
		Token121 = new FieldValue(-1101881950, 2);
		Token089 = new FieldValue(168796640, 2);
		Token137 = new FieldValue(-1261036778, 12);
		Token139 = new FieldValue(-1189171851, 8);
		Token077 = new FieldValue(787524743, 2);
		Token178 = new FieldValue(2100508304, 2);
		Token050 = new FieldValue(-695660951, 2);
		Token133 = new FieldValue(2050360282, 12);
		Token170 = new FieldValue(-335090742, 12);
		Token127 = new FieldValue(1967211177, 2);
		Token146 = new FieldValue(819398409, 2);
		Token057 = new FieldValue(-841783440, 2);
		Token051 = new FieldValue(1640987080, 12);
		Token066 = new FieldValue(850579686, 2);
		Token088 = new FieldValue(-482213362, 3);
		Token132 = new FieldValue(133098574, 11);
		Token208 = new FieldValue(-1598676158, 2);
		Token160 = new FieldValue(-924807773, 2);
		Token086 = new FieldValue(85450843, 2);
		Token042 = new FieldValue(-331335819, 2);
		Token067 = new FieldValue(129854645, 2);
		Token014 = new FieldValue(1860933587, 5);
		Token101 = new FieldValue(1422507693, 12);
		Token049 = new FieldValue(-925757620, 2);
		Token058 = new FieldValue(-1360754743, 2);
		Token159 = new FieldValue(644112138, 12);
		Token111 = new FieldValue(-1350880340, 2);
		Token190 = new FieldValue(-1921924716, 2);
		Token114 = new FieldValue(1947727447, 2);
		Token108 = new FieldValue(-630969443, 2);
		Token037 = new FieldValue(-1499690322, 2);
		Token091 = new FieldValue(-1924526410, 12);
		Token048 = new FieldValue(-54576977, 2);
		Token103 = new FieldValue(-322276365, 2);
		Token204 = new FieldValue(420435102, 2);
		Token205 = new FieldValue(1162399567, 2);
		Token044 = new FieldValue(1659465858, 2);
		Token054 = new FieldValue(1119611986, 2);
		Token093 = new FieldValue(2064932315, 12);
		Token082 = new FieldValue(-2095656176, 11);
		Token123 = new FieldValue(241722668, 2);
		Token080 = new FieldValue(-1984376069, 8);
		Token096 = new FieldValue(-1609264975, 2);
		Token001 = new FieldValue(-952158668, 2);
		Token002 = new FieldValue(-1055661448, 2);
		Token011 = new FieldValue(1500690033, 8);
		Token076 = new FieldValue(-902232640, 2);
		Token038 = new FieldValue(246014399, 2);
		Token028 = new FieldValue(2039057514, 2);
		Token045 = new FieldValue(1760945869, 5);
		Token074 = new FieldValue(-1910986350, 2);
		Token110 = new FieldValue(1490647347, 2);
		Token061 = new FieldValue(-1401613004, 2);
		Token128 = new FieldValue(-1023492594, 6);
		Token064 = new FieldValue(-492157665, 11);
		Token052 = new FieldValue(-248851792, 2);
		Token068 = new FieldValue(-1399917411, 8);
		Token161 = new FieldValue(-1920122904, 2);
		Token164 = new FieldValue(1010189649, 2);
		Token197 = new FieldValue(-49627016, 11);
		Token012 = new FieldValue(899635576, 2);
		Token193 = new FieldValue(2076928552, 2);
		Token152 = new FieldValue(640612672, 5);
		Token148 = new FieldValue(-1001318427, 2);
		Token154 = new FieldValue(563008065, 2);
		Token099 = new FieldValue(-1621032055, 2);
		Token135 = new FieldValue(1367500817, 2);
		Token181 = new FieldValue(886219497, 2);
		Token207 = new FieldValue(904002111, 12);
		Token184 = new FieldValue(-141892960, 2);
		Token131 = new FieldValue(1955628187, 2);
		Token072 = new FieldValue(1507488265, 2);
		Token060 = new FieldValue(760575325, 2);
		Token021 = new FieldValue(933852791, 2);
		Token034 = new FieldValue(-955282485, 2);
		Token018 = new FieldValue(1335047589, 12);
		Token094 = new FieldValue(345486559, 2);
		Token112 = new FieldValue(-2048289734, 2);
		Token182 = new FieldValue(-1914232282, 2);
		Token212 = new FieldValue(-615784811, 2);
		Token102 = new FieldValue(-1549080039, 2);
		Token047 = new FieldValue(-1454663968, 2);
		Token079 = new FieldValue(1557919042, 2);
		Token035 = new FieldValue(-1569139582, 8);
		Token104 = new FieldValue(410188156, 2);
		Token059 = new FieldValue(-1909198248, 8);
		Token027 = new FieldValue(-3246597, 2);
		Token191 = new FieldValue(-167891841, 2);
		Token187 = new FieldValue(-1035505718, 2);
		Token063 = new FieldValue(-893211365, 7);
		Token169 = new FieldValue(-197126257, 2);
		Token081 = new FieldValue(-172036628, 8);
		Token026 = new FieldValue(115132319, 8);
		Token163 = new FieldValue(1161498386, 2);
		Token206 = new FieldValue(-2056691455, 2);
		Token055 = new FieldValue(1631833943, 12);
		Token095 = new FieldValue(-2075007473, 2);
		Token189 = new FieldValue(2013373796, 2);
		Token198 = new FieldValue(1687216663, 5);
		Token009 = new FieldValue(-1993109259, 2);
		Token203 = new FieldValue(-2127667986, 2);
		Token036 = new FieldValue(2005588049, 2);
		Token019 = new FieldValue(-1586403974, 12);
		Token090 = new FieldValue(-1732351486, 12);
		Token083 = new FieldValue(1148700161, 12);
		Token056 = new FieldValue(1468135062, 8);
		Token098 = new FieldValue(-47943606, 2);
		Token192 = new FieldValue(11805185, 12);
		Token118 = new FieldValue(462802226, 2);
		Token084 = new FieldValue(1187647729, 2);
		Token020 = new FieldValue(-1745391768, 2);
		Token166 = new FieldValue(-2081447431, 8);
		Token065 = new FieldValue(1364341215, 2);
		Token144 = new FieldValue(-1471679904, 2);
		Token010 = new FieldValue(-763308295, 12);
		Token116 = new FieldValue(-714773352, 2);
		Token022 = new FieldValue(-366270265, 12);
		Token194 = new FieldValue(1292251084, 12);
		Token007 = new FieldValue(-894239836, 2);
		Token149 = new FieldValue(941226422, 2);
		Token122 = new FieldValue(539035293, 2);
		Token145 = new FieldValue(1414383722, 5);
		Token069 = new FieldValue(-1325695969, 11);
		Token039 = new FieldValue(1158974610, 2);
		Token209 = new FieldValue(1511663176, 2);
		Token171 = new FieldValue(1706631115, 2);
		Token031 = new FieldValue(-876108024, 12);
		Token025 = new FieldValue(-1084730208, 2);
		Token185 = new FieldValue(1836161045, 2);
		Token156 = new FieldValue(-1150982828, 2);
		Token175 = new FieldValue(209646979, 2);
		Token211 = new FieldValue(1299868879, 2);
		Token016 = new FieldValue(1758720249, 2);
		Token120 = new FieldValue(666092414, 2);
		Token155 = new FieldValue(-1134660030, 12);
		Token172 = new FieldValue(-1994002025, 2);
		Token117 = new FieldValue(-1374235938, 2);
		Token210 = new FieldValue(1786110548, 2);
		Token196 = new FieldValue(-638406385, 2);
		Token179 = new FieldValue(-1198258289, 2);
		Token162 = new FieldValue(-508059150, 11);
		Token129 = new FieldValue(1963564224, 12);
		Token134 = new FieldValue(-337064217, 2);
		Token046 = new FieldValue(-1116103464, 2);
		Token125 = new FieldValue(-1878104269, 2);
		Token071 = new FieldValue(1799381645, 2);
		Token075 = new FieldValue(828036194, 7);
		Token130 = new FieldValue(-827373861, 6);
		Token032 = new FieldValue(-1709425048, 12);
		Token141 = new FieldValue(247797321, 4);
		Token073 = new FieldValue(-197739230, 2);
		Token043 = new FieldValue(-1153552695, 2);
		Token150 = new FieldValue(1830990090, 2);
		Token142 = new FieldValue(-1373024095, 8);
		Token180 = new FieldValue(723650850, 2);
		Token186 = new FieldValue(-1134319172, 2);
		Token030 = new FieldValue(1192596782, 12);
		Token033 = new FieldValue(-120648771, 12);
		Token113 = new FieldValue(-636270139, 8);
		Token140 = new FieldValue(-1626408123, 9);
		Token151 = new FieldValue(1938027407, 2);
		Token167 = new FieldValue(1535732508, 2);
		Token105 = new FieldValue(615779547, 12);
		Token106 = new FieldValue(1322075192, 2);
		Token136 = new FieldValue(-1403450492, 2);
		Token070 = new FieldValue(-1551566990, 2);
		Token029 = new FieldValue(809550839, 12);
		Token078 = new FieldValue(-646843036, 2);
		Token024 = new FieldValue(-1806737729, 2);
		Token015 = new FieldValue(-1056517386, 2);
		Token147 = new FieldValue(1627406360, 2);
		Token041 = new FieldValue(-828841876, 2);
		Token008 = new FieldValue(-1562574432, 2);
		Token188 = new FieldValue(2386480, 2);
	}

	/// <summary>
	/// The enumerator is created with -2 and then bound to this host through its Host property.
	/// What it yields, and in what order, is decided by FieldValueEnumerator. Each call returns a
	/// new enumerator, so separate callers do not share a position.
	/// </summary>
	public IEnumerable<FieldValue> Enumerate()
	{
		FieldValueEnumerator enumerator = new FieldValueEnumerator(-2);
		enumerator.Host = this;
		return enumerator;
	}

	/// <summary>
	/// Plain accessor for the sorted flag. SortedTokens neither reads nor sets this flag, so it
	/// does not reflect whether sortedTokens has been built.
	/// </summary>
	public bool IsSorted()
	{
		return sorted;
	}

	public void SetSorted(bool b)
	{
		sorted = b;
	}

	/// <summary>
	/// Built lazily with double-checked locking. The unlocked null test skips the lock once the
	/// array exists. The second test inside the lock stops two threads that both saw null from
	/// sorting twice. The caller receives the cached array itself, not a copy, so every caller sees
	/// changes made to its elements.
	/// </summary>
	public FieldValue[] SortedTokens()
	{
		if (sortedTokens == null)
		{
			lock (this)
			{
				if (sortedTokens == null)
				{
					// A capacity of 256 is larger than the 213 token fields declared here, so
					// filling the list does not force it to grow.
					List<FieldValue> list = new List<FieldValue>(256);
					foreach (FieldValue item in Enumerate())
					{
						list.Add(item);
					}
					// The comparison delegate is created from SortCache.Instance.Compare on first
					// use and kept in the static SortComparison field, so later sorts reuse it.
					// List.Sort is not stable, so tokens that compare equal may end up in any
					// relative order.
					list.Sort(SortCache.SortComparison ?? (SortCache.SortComparison = SortCache.Instance.Compare));
					// Only a fully sorted array is assigned. Threads taking the unlocked fast path
					// therefore see either null or the finished array.
					sortedTokens = list.ToArray();
				}
			}
		}
		return sortedTokens;
	}

	/// <summary>
	/// Token001 through Token213 are public readonly fields. Each is assigned exactly once, in the
	/// constructor, and read directly by callers or through the enumerator.
	/// </summary>
	public readonly FieldValue Token001;

	public readonly FieldValue Token002;

	public readonly FieldValue Token003;

	public readonly FieldValue Token004;

	public readonly FieldValue Token005;

	public readonly FieldValue Token006;

	public readonly FieldValue Token007;

	public readonly FieldValue Token008;

	public readonly FieldValue Token009;

	public readonly FieldValue Token010;

	public readonly FieldValue Token011;

	public readonly FieldValue Token012;

	public readonly FieldValue Token013;

	public readonly FieldValue Token014;

	public readonly FieldValue Token015;

	public readonly FieldValue Token016;

	public readonly FieldValue Token017;

	public readonly FieldValue Token018;

	public readonly FieldValue Token019;

	public readonly FieldValue Token020;

	public readonly FieldValue Token021;

	public readonly FieldValue Token022;

	public readonly FieldValue Token023;

	public readonly FieldValue Token024;

	public readonly FieldValue Token025;

	public readonly FieldValue Token026;

	public readonly FieldValue Token027;

	public readonly FieldValue Token028;

	public readonly FieldValue Token029;

	public readonly FieldValue Token030;

	public readonly FieldValue Token031;

	public readonly FieldValue Token032;

	public readonly FieldValue Token033;

	public readonly FieldValue Token034;

	public readonly FieldValue Token035;

	public readonly FieldValue Token036;

	public readonly FieldValue Token037;

	public readonly FieldValue Token038;

	public readonly FieldValue Token039;

	public readonly FieldValue Token040;

	public readonly FieldValue Token041;

	public readonly FieldValue Token042;

	public readonly FieldValue Token043;

	public readonly FieldValue Token044;

	public readonly FieldValue Token045;

	public readonly FieldValue Token046;

	public readonly FieldValue Token047;

	public readonly FieldValue Token048;

	public readonly FieldValue Token049;

	public readonly FieldValue Token050;

	public readonly FieldValue Token051;

	public readonly FieldValue Token052;

	public readonly FieldValue Token053;

	public readonly FieldValue Token054;

	public readonly FieldValue Token055;

	public readonly FieldValue Token056;

	public readonly FieldValue Token057;

	public readonly FieldValue Token058;

	/// <summary>
	/// Cache for SortedTokens. It stays null until the first call and is never reset afterwards in
	/// this class.
	/// </summary>
	private FieldValue[] sortedTokens;

	public readonly FieldValue Token059;

	public readonly FieldValue Token060;

	public readonly FieldValue Token061;

	public readonly FieldValue Token062;

	public readonly FieldValue Token063;

	public readonly FieldValue Token064;

	public readonly FieldValue Token065;

	public readonly FieldValue Token066;

	public readonly FieldValue Token067;

	public readonly FieldValue Token068;

	public readonly FieldValue Token069;

	public readonly FieldValue Token070;

	public readonly FieldValue Token071;

	public readonly FieldValue Token072;

	public readonly FieldValue Token073;

	public readonly FieldValue Token074;

	public readonly FieldValue Token075;

	public readonly FieldValue Token076;

	public readonly FieldValue Token077;

	public readonly FieldValue Token078;

	public readonly FieldValue Token079;

	public readonly FieldValue Token080;

	public readonly FieldValue Token081;

	public readonly FieldValue Token082;

	public readonly FieldValue Token083;

	public readonly FieldValue Token084;

	public readonly FieldValue Token085;

	public readonly FieldValue Token086;

	public readonly FieldValue Token087;

	public readonly FieldValue Token088;

	public readonly FieldValue Token089;

	public readonly FieldValue Token090;

	public readonly FieldValue Token091;

	public readonly FieldValue Token092;

	public readonly FieldValue Token093;

	public readonly FieldValue Token094;

	public readonly FieldValue Token095;

	public readonly FieldValue Token096;

	public readonly FieldValue Token097;

	public readonly FieldValue Token098;

	public readonly FieldValue Token099;

	public readonly FieldValue Token100;

	public readonly FieldValue Token101;

	public readonly FieldValue Token102;

	public readonly FieldValue Token103;

	public readonly FieldValue Token104;

	public readonly FieldValue Token105;

	public readonly FieldValue Token106;

	public readonly FieldValue Token107;

	public readonly FieldValue Token108;

	public readonly FieldValue Token109;

	public readonly FieldValue Token110;

	public readonly FieldValue Token111;

	public readonly FieldValue Token112;

	public readonly FieldValue Token113;

	public readonly FieldValue Token114;

	public readonly FieldValue Token115;

	public readonly FieldValue Token116;

	public readonly FieldValue Token117;

	public readonly FieldValue Token118;

	public readonly FieldValue Token119;

	public readonly FieldValue Token120;

	public readonly FieldValue Token121;

	public readonly FieldValue Token122;

	public readonly FieldValue Token123;

	public readonly FieldValue Token124;

	public readonly FieldValue Token125;

	public readonly FieldValue Token126;

	public readonly FieldValue Token127;

	public readonly FieldValue Token128;

	public readonly FieldValue Token129;

	public readonly FieldValue Token130;

	public readonly FieldValue Token131;

	public readonly FieldValue Token132;

	public readonly FieldValue Token133;

	public readonly FieldValue Token134;

	public readonly FieldValue Token135;

	public readonly FieldValue Token136;

	public readonly FieldValue Token137;

	/// <summary>
	/// Set only through SetSorted and read only through IsSorted. No other member in this class
	/// uses it.
	/// </summary>
	private bool sorted;

	public readonly FieldValue Token138;

	public readonly FieldValue Token139;

	public readonly FieldValue Token140;

	public readonly FieldValue Token141;

	public readonly FieldValue Token142;

	public readonly FieldValue Token143;

	public readonly FieldValue Token144;

	public readonly FieldValue Token145;

	public readonly FieldValue Token146;

	public readonly FieldValue Token147;

	public readonly FieldValue Token148;

	public readonly FieldValue Token149;

	public readonly FieldValue Token150;

	public readonly FieldValue Token151;

	public readonly FieldValue Token152;

	public readonly FieldValue Token153;

	public readonly FieldValue Token154;

	public readonly FieldValue Token155;

	public readonly FieldValue Token156;

	public readonly FieldValue Token157;

	public readonly FieldValue Token158;

	public readonly FieldValue Token159;

	public readonly FieldValue Token160;

	public readonly FieldValue Token161;

	public readonly FieldValue Token162;

	public readonly FieldValue Token163;

	public readonly FieldValue Token164;

	public readonly FieldValue Token165;

	public readonly FieldValue Token166;

	public readonly FieldValue Token167;

	public readonly FieldValue Token168;

	public readonly FieldValue Token169;

	public readonly FieldValue Token170;

	public readonly FieldValue Token171;

	public readonly FieldValue Token172;

	public readonly FieldValue Token173;

	public readonly FieldValue Token174;

	public readonly FieldValue Token175;

	public readonly FieldValue Token176;

	public readonly FieldValue Token177;

	public readonly FieldValue Token178;

	public readonly FieldValue Token179;

	public readonly FieldValue Token180;

	public readonly FieldValue Token181;

	public readonly FieldValue Token182;

	public readonly FieldValue Token183;

	public readonly FieldValue Token184;

	public readonly FieldValue Token185;

	public readonly FieldValue Token186;

	public readonly FieldValue Token187;

	public readonly FieldValue Token188;

	public readonly FieldValue Token189;

	public readonly FieldValue Token190;

	public readonly FieldValue Token191;

	public readonly FieldValue Token192;

	public readonly FieldValue Token193;

	public readonly FieldValue Token194;

	public readonly FieldValue Token195;

	public readonly FieldValue Token196;

	public readonly FieldValue Token197;

	public readonly FieldValue Token198;

	public readonly FieldValue Token199;

	public readonly FieldValue Token200;

	public readonly FieldValue Token201;

	public readonly FieldValue Token202;

	public readonly FieldValue Token203;

	public readonly FieldValue Token204;

	public readonly FieldValue Token205;

	public readonly FieldValue Token206;

	public readonly FieldValue Token207;

	public readonly FieldValue Token208;

	public readonly FieldValue Token209;

	public readonly FieldValue Token210;

	public readonly FieldValue Token211;

	public readonly FieldValue Token212;

	/// <summary>
	/// Last of the token fields. The constructor assigns it early, after Token115 and Token013 and
	/// ahead of most of the others.
	/// </summary>
	public readonly FieldValue Token213;

	[Serializable]
	private sealed partial class SortCache
	{
		/// <summary>
		/// Static and shared by all hosts. It starts null and is filled by SortedTokens with a
		/// delegate bound to Instance.Compare. Two threads filling it at once each store an
		/// equivalent delegate.
		/// </summary>
		public static Comparison<FieldValue> SortComparison;

		/// <summary>
		/// Single instance whose Compare method supplies the sort order for SortedTokens.
		/// </summary>
		public static readonly SortCache Instance = new SortCache();
	}
}
