using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using ExcelNumberFormat;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Excel の表示形式による値の書式設定
    /// </summary>
    /// <remarks>
    /// The formatting itself is handed on to ExcelNumberFormat (1900 date system). This class picks
    /// the section that applies, for its colour and date kind, and adds what the Japanese Excel
    /// shows beyond that package: eras without [$-411], the weekdays aaa/aaaa and [DBNum1]-[DBNum3].
    /// </remarks>
    public static class Format
    {
        /// <summary>組み込みの表示形式 (番号 0～49、日本語版 Excel)</summary>
        private static readonly string[] builtInFormats = {
            "General", "0", "0.00", "#,##0", "#,##0.00",
            "\"¥\"#,##0;\"¥\"\\-#,##0", "\"¥\"#,##0;[Red]\"¥\"\\-#,##0",
            "\"¥\"#,##0.00;\"¥\"\\-#,##0.00", "\"¥\"#,##0.00;[Red]\"¥\"\\-#,##0.00",
            "0%", "0.00%", "0.00E+00", "# ?/?", "# ??/??", "yyyy/m/d", "d-mmm-yy", "d-mmm", "mmm-yy",
            "h:mm AM/PM", "h:mm:ss AM/PM", "h:mm", "h:mm:ss", "yyyy/m/d h:mm",
            "General", "General", "General", "General",
            "[$-411]ge.m.d", "[$-411]ggge\"年\"m\"月\"d\"日\"", "[$-411]ggge\"年\"m\"月\"d\"日\"", "m/d/yy",
            "yyyy\"年\"m\"月\"d\"日\"", "h\"時\"mm\"分\"", "h\"時\"mm\"分\"ss\"秒\"", "yyyy\"年\"m\"月\"", "m\"月\"d\"日\"",
            "[$-411]ge.m.d", "#,##0;-#,##0", "#,##0;[Red]-#,##0", "#,##0.00;-#,##0.00", "#,##0.00;[Red]-#,##0.00",
            "_ * #,##0_ ;_ * \\-#,##0_ ;_ * \"-\"_ ;_ @_ ", "_ \"¥\"* #,##0_ ;_ \"¥\"* \\-#,##0_ ;_ \"¥\"* \"-\"_ ;_ @_ ",
            "_ * #,##0.00_ ;_ * \\-#,##0.00_ ;_ * \"-\"??_ ;_ @_ ", "_ \"¥\"* #,##0.00_ ;_ \"¥\"* \\-#,##0.00_ ;_ \"¥\"* \"-\"??_ ;_ @_ ",
            "mm:ss", "[h]:mm:ss", "mm:ss.0", "##0.0E+0", "@"
        };

        /// <summary>色の名前とパレット番号</summary>
        private static readonly string[] colorNames = { "Black", "White", "Red", "Green", "Blue", "Yellow", "Magenta", "Cyan" };

        /// <summary>
        /// A shared General format, used when formatMode is off and when a numeric format cannot be
        /// parsed.
        /// </summary>
        private static readonly NumberFormat general = new NumberFormat("General");

        /// <summary>表示形式の 1 区分</summary>
        private class Section
        {
            public string text;
            /// <summary>
            /// -1 means no colour; otherwise this is the palette number set by a colour tag.
            /// </summary>
            public int color = -1;
            /// <summary>
            /// 0 when the section has no [DBNum] tag.
            /// </summary>
            public int dbNum;
            public bool weekday;
            public bool hasText;
            /// <summary>
            /// op is null when the section has no [condition], and limit is then unused.
            /// </summary>
            public string op;
            public double limit;
        }

        /// <summary>
        /// 値を表示形式に従って文字列にします
        /// </summary>
        public static string FormatString(string source, double value, string format, int formatNo, ref int fontColor, ref bool isDateTime, bool formatMode)
        {
            bool numeric = source.Length > 0 && source[0] == '\u0001';
            string text = numeric ? source.Substring(1) : source;
            isDateTime = false;
            if (!formatMode)
            {
                // With formatMode off, a number is shown in General format with its marker kept,
                // and text is returned as it came.
                return numeric ? source[0] + general.Format(value, CultureInfo.InvariantCulture) : source;
            }
            if (string.IsNullOrEmpty(format))
            {
                // For example, formatNo 14 gives yyyy/m/d, and a number outside 0 to 49 gives
                // General.
                format = (formatNo >= 0 && formatNo < builtInFormats.Length) ? builtInFormats[formatNo] : "General";
            }

            List<Section> sections = new List<Section>();
            foreach (string part in Split(format))
            {
                // Every section is prepared with the same value, so a weekday code shows that
                // value's day in whichever section ends up chosen.
                sections.Add(Prepare(part, value));
            }
            int no = numeric ? NumberSection(sections, value) : TextSection(sections);
            // Only TextSection returns -1, so text with no text section, as with format 0.00, is
            // returned unchanged.
            if (no < 0) { return text; }
            Section section = sections[no];
            // fontColor keeps the value passed in when the chosen section names no colour.
            if (section.color != -1) { fontColor = section.color; }

            string[] texts = new string[sections.Count];
            for (int i = 0; i < texts.Length; i++) { texts[i] = sections[i].text; }
            // All sections are rejoined, so ExcelNumberFormat sees the full format and makes its
            // own choice of section.
            NumberFormat numberFormat = new NumberFormat(string.Join(";", texts));
            // A format that ExcelNumberFormat rejects falls back to General for numbers and to @
            // for text.
            if (!numberFormat.IsValid) { numberFormat = numeric ? general : new NumberFormat("@"); }
            string result = numberFormat.Format(numeric ? (object)value : text, CultureInfo.InvariantCulture);
            if (numeric)
            {
                NumberFormat applied = new NumberFormat(section.text);
                // isDateTime comes from the chosen section alone. With 0;yyyy/m/d, for example,
                // only negative values report a date.
                isDateTime = section.weekday || applied.IsDateTimeFormat || applied.IsTimeSpanFormat;
                // [DBNum] is applied to the finished text, after formatting.
                if (section.dbNum >= 1 && section.dbNum <= 3) { result = ToDBNum(result, section.dbNum, isDateTime); }
                result = source[0] + result;
            }
            return result;
        }

        /// <summary>
        /// 表示形式が日付 (4) または時刻 (5) のとき、その種類を返します
        /// </summary>
        internal static int GetDateKind(string format)
        {
            List<string> parts = Split(format);
            // Only the first section decides, and a format that is neither a date nor a time
            // returns 0.
            Section section = Prepare(parts[0], 0);
            NumberFormat numberFormat = new NumberFormat(section.text);
            if (!section.weekday && !numberFormat.IsDateTimeFormat && !numberFormat.IsTimeSpanFormat) { return 0; }
            // A section is a date when it has a year, day, era or weekday code, or a month (m
            // without hours or seconds beside it). Quoted text and [..] tags are left out first.
            string codes = "";
            for (int i = 0; i < parts[0].Length; i++)
            {
                char c = char.ToLowerInvariant(parts[0][i]);
                if (c == '"') { i = End(parts[0], i, '"'); }
                else if (c == '[')
                {
                    // Elapsed time ([h], [mm], [ss]) counts; colours, conditions and locales don't.
                    int end = End(parts[0], i, ']');
                    string tag = parts[0].Substring(i + 1, Math.Max(0, end - i - 1)).ToLowerInvariant();
                    // For example, [h] adds h, so [h]:mm:ss counts as a time, while [Red] adds
                    // nothing.
                    if (tag.Length > 0 && tag.Trim('h', 'm', 's').Length == 0) { codes += tag; }
                    i = end;
                }
                else if (c == '\\' || c == '_' || c == '*') { i++; }
                else if (string.Compare(parts[0], i, "AM/PM", 0, 5, StringComparison.OrdinalIgnoreCase) == 0) { i += 4; }
                else if (string.Compare(parts[0], i, "A/P", 0, 3, StringComparison.OrdinalIgnoreCase) == 0) { i += 2; }
                else { codes += c; }
            }
            // For example, yyyy/m/d and m"月"d"日" give 4 because of y and d, while h:mm and mm:ss
            // give 5 because m sits beside h or s. AM/PM was stepped over above, so its a does not
            // count as a weekday code.
            bool date = codes.IndexOfAny(new[] { 'y', 'd', 'g', 'e', 'a' }) >= 0 || (codes.IndexOf('m') >= 0 && codes.IndexOf('h') < 0 && codes.IndexOf('s') < 0);
            return date ? 4 : 5;
        }

        /// <summary>区切り文字 ; で区分に分けます</summary>
        private static List<string> Split(string format)
        {
            List<string> parts = new List<string>();
            int start = 0;
            for (int i = 0; i < format.Length; i++)
            {
                char c = format[i];
                // Quoted text, [..] tags and the character after \, _ or * are stepped over, so a
                // ; inside them does not split the format.
                if (c == '"') { i = End(format, i, '"'); }
                else if (c == '[') { i = End(format, i, ']'); }
                else if (c == '\\' || c == '_' || c == '*') { i++; }
                else if (c == ';')
                {
                    parts.Add(format.Substring(start, i - start));
                    start = i + 1;
                }
            }
            // The last part is always added, so the list is never empty. For example, 0;[Red]-0
            // gives 0 and [Red]-0, 0; gives 0 and an empty part, and an empty format gives one
            // empty part.
            parts.Add(format.Substring(Math.Min(start, format.Length)));
            return parts;
        }

        private static int End(string format, int start, char close)
        {
            // Returns the index of close after start, or the last index when there is none, so the
            // caller's loop stops at the end; for an unclosed quote in a 4-character string, it
            // returns 3.
            int end = format.IndexOf(close, start + 1);
            return (end < 0) ? format.Length - 1 : end;
        }

        /// <summary>
        /// 1 区分を ExcelNumberFormat に渡せる形にし、色・条件・[DBNum] を取り出します
        /// </summary>
        private static Section Prepare(string part, double value)
        {
            Section section = new Section();
            StringBuilder sb = new StringBuilder();
            bool locale = false, era = false;
            for (int i = 0; i < part.Length; i++)
            {
                char c = part[i];
                if (c == '"' || c == '[')
                {
                    int end = End(part, i, (c == '"') ? '"' : ']');
                    string tag = part.Substring(i, end - i + 1);
                    i = end;
                    // Quoted text is copied as it stands.
                    if (c == '"') { sb.Append(tag); continue; }
                    tag = tag.Trim('[', ']');
                    int n;
                    if (tag.StartsWith("DBNum", StringComparison.OrdinalIgnoreCase) && int.TryParse(tag.Substring(5), out n))
                    {
                        // [DBNum] tags are recorded and left out of the text, so ExcelNumberFormat
                        // never sees them.
                        section.dbNum = n;
                        continue;
                    }
                    int color = Array.FindIndex(colorNames, name => string.Equals(name, tag, StringComparison.OrdinalIgnoreCase));
                    // Named colours map to palette 8 onward, from Black 8 to Cyan 15. [ColorN]
                    // maps to N + 7, so [Color3] and [Red] both give 10.
                    if (color >= 0) { section.color = color + 8; }
                    else if (tag.StartsWith("Color", StringComparison.OrdinalIgnoreCase) && int.TryParse(tag.Substring(5), out n)) { section.color = n + 7; }
                    else if (tag.StartsWith("$")) { locale = true; if (tag.EndsWith("0411")) { tag = "$-411"; } }
                    else if (tag.Length > 1 && "<>=".IndexOf(tag[0]) >= 0)
                    {
                        // For example, [>=100] gives op >= and limit 100, and [<0] gives < and 0.
                        // A limit that does not parse stays 0.
                        int length = (tag.Length > 1 && "<>=".IndexOf(tag[1]) >= 0) ? 2 : 1;
                        section.op = tag.Substring(0, length);
                        double.TryParse(tag.Substring(length), NumberStyles.Float, CultureInfo.InvariantCulture, out section.limit);
                    }
                    // Colour, locale and condition tags are all written back in brackets for
                    // ExcelNumberFormat.
                    sb.Append('[').Append(tag).Append(']');
                }
                else if ((c == '\\' || c == '_' || c == '*') && i + 1 < part.Length)
                {
                    // The escape and the character after it are copied as a pair, so that
                    // character is not read as a code.
                    sb.Append(c).Append(part[++i]);
                }
                else if (char.ToLowerInvariant(c) == 'a' && string.Compare(part, i, "aaa", 0, 3, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    // aaa/aaaa: the Japanese weekday, written as literal text (serial 1 is a Sunday).
                    int length = (i + 3 < part.Length && char.ToLowerInvariant(part[i + 3]) == 'a') ? 4 : 3;
                    section.weekday = true;
                    // For example, serial 45000 gives (45000 + 6) mod 7 = 3, which is 水, or 水曜日
                    // for aaaa. A negative value still sets weekday but adds no text.
                    if (value >= 0) { sb.Append('"').Append("日月火水木金土"[(int)((Math.Floor(value) + 6) % 7)]).Append(length == 4 ? "曜日\"" : "\""); }
                    // Steps over the rest of aaa or aaaa.
                    i += length - 1;
                }
                else
                {
                    // @ marks a text section for NumberSection and TextSection.
                    if (c == '@') { section.hasText = true; }
                    // g and e, in either case, mark era codes.
                    if ("gGeE".IndexOf(c) >= 0) { era = true; }
                    // A letter outside ASCII (年, 円 ...) is shown as it stands, as Excel shows it.
                    sb.Append(c > '\u007f' ? "\\" + c : c.ToString());
                }
            }
            // Japanese eras (g, e) need the Japanese locale where the format names none.
            section.text = (era && !locale) ? "[$-411]" + sb : sb.ToString();
            return section;
        }

        /// <summary>数値に当てはまる区分 (正・負・ゼロまたは条件)</summary>
        private static int NumberSection(List<Section> sections, double value)
        {
            // Only the first three sections apply to numbers, and a last section holding @ is
            // dropped, so 0;@ is treated as one section. count is at least 1, since Split never
            // returns an empty list.
            int count = Math.Min(sections.Count, 3);
            if (count > 1 && sections[count - 1].hasText) { count--; }
            // Without conditions, the tests compare with 0. With two sections, values of 0 and
            // above take section 0 and values below take section 1. With three sections, values
            // above 0 take section 0, values below 0 take section 1, and 0 itself takes section 2.
            // A section's own [condition] replaces the test for that section.
            if (count == 1 || Matches(sections[0], value, (count == 2) ? ">=" : ">")) { return 0; }
            if (count == 2 || Matches(sections[1], value, "<")) { return 1; }
            return 2;
        }

        /// <summary>文字列に当てはまる区分 (4 番目か @ を含む区分、なければ -1)</summary>
        private static int TextSection(List<Section> sections)
        {
            // A fourth section is always the text section; otherwise the last section with @ is
            // used, or -1 is returned when none has one.
            if (sections.Count >= 4) { return 3; }
            return sections.FindLastIndex(section => section.hasText);
        }

        private static bool Matches(Section section, double value, string op)
        {
            // The section's own operator and limit take precedence; otherwise op is tested against
            // 0. Any operator not listed, such as =, tests equality.
            double limit = (section.op == null) ? 0 : section.limit;
            switch (section.op ?? op)
            {
                case "<": return value < limit;
                case "<=": return value <= limit;
                case ">": return value > limit;
                case ">=": return value >= limit;
                case "<>": return value != limit;
                default: return value == limit;
            }
        }

        /// <summary>
        /// [DBNum1] 漢数字、[DBNum2] 大字、[DBNum3] 全角数字に置き換えます
        /// </summary>
        private static string ToDBNum(string formatted, int dbNum, bool isDateTime)
        {
            // [DBNum1] and [DBNum3] share this digit string, but [DBNum3] then uses full-width
            // digits instead.
            string digits = (dbNum == 2) ? "零壱弐参四伍六七八九" : "〇一二三四五六七八九";
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < formatted.Length; i++)
            {
                char c = formatted[i];
                // Anything other than an ASCII digit is copied, since char.IsDigit also accepts
                // other digits above '9'. Outside dates, a . followed by a digit becomes ・, or ．
                // for [DBNum3].
                if (!char.IsDigit(c) || c > '9')
                {
                    bool point = c == '.' && !isDateTime && i + 1 < formatted.Length && char.IsDigit(formatted[i + 1]);
                    sb.Append(!point ? c : (dbNum == 3) ? '．' : '・');
                    continue;
                }
                int start = i;
                StringBuilder run = new StringBuilder();
                for (; i < formatted.Length; i++)
                {
                    // A run takes ASCII digits and drops any comma that sits before a digit, so
                    // 1,234 becomes the run 1234.
                    if (formatted[i] >= '0' && formatted[i] <= '9') { run.Append(formatted[i]); }
                    else if (!(formatted[i] == ',' && i + 1 < formatted.Length && char.IsDigit(formatted[i + 1]))) { break; }
                }
                // Steps back one so the outer loop's i++ lands on the character that ended the
                // run.
                i--;
                // Decimals, 4-digit years and [DBNum3] go digit by digit; the rest by place value.
                if (dbNum == 3 || (start > 0 && formatted[start - 1] == '.') || (isDateTime && run.Length == 4))
                {
                    // For example, with [DBNum1] the date 2024/1/5 gives 二〇二四/一/五, and 12.5 gives
                    // 十二・五, with its decimal written digit by digit; [DBNum3] turns 2024 into
                    // ２０２４.
                    foreach (char d in run.ToString()) { sb.Append((dbNum == 3) ? (char)('０' + d - '0') : digits[d - '0']); }
                }
                else
                {
                    // Leading zeros are trimmed first; a run of only zeros leaves an empty string,
                    // which PlaceValue shows as the zero digit.
                    sb.Append(PlaceValue(run.ToString().TrimStart('0'), digits, dbNum));
                }
            }
            return sb.ToString();
        }

        private static string PlaceValue(string number, string digits, int dbNum)
        {
            // An empty number means zero: 〇, or 零 for [DBNum2].
            if (number.Length == 0) { return digits.Substring(0, 1); }
            string units = (dbNum == 2) ? "拾百阡" : "十百千";
            string groups = (dbNum == 2) ? "萬億兆京" : "万億兆京";
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < number.Length; i++)
            {
                int d = number[i] - '0';
                // place counts from the right. The units 十, 百 and 千 go at place mod 4 = 1, 2 and
                // 3, and the group marks at places 4, 8, 12 and 16.
                int place = number.Length - 1 - i;
                if (d != 0)
                {
                    // One is left out before ten and hundred: 十, 百, but 一千.
                    if (d != 1 || place % 4 == 0 || place % 4 == 3) { sb.Append(digits[d]); }
                    // For example, 1234 gives 一千二百三十四 with [DBNum1].
                    if (place % 4 != 0) { sb.Append(units[place % 4 - 1]); }
                }
                // A group mark is added only when the four digits ending here are not all zero.
                // For example, 10000 gives 一万, and 100000000 gives 一億 with no 万. From place 20 up,
                // no mark is added.
                if (place % 4 == 0 && place > 0 && place / 4 <= groups.Length && number.Substring(Math.Max(0, i - 3), Math.Min(4, i + 1)).Trim('0').Length > 0)
                {
                    sb.Append(groups[place / 4 - 1]);
                }
            }
            return sb.ToString();
        }
    }
}
