// Part of the SQL Server stand-in: rewrites the T-SQL that the library sends just enough to run on
// PostgreSQL. String +, Str(), LTrim/RTrim and the dbo schema are supplied on the PostgreSQL side.
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

static class TSql
{
    const RegexOptions Blind = RegexOptions.IgnoreCase;

    public static string ToPostgres(string sql)
    {
        // String literals are set aside so that nothing inside them is read as SQL.
        var literals = new List<string>();
        string s = Regex.Replace(sql, "'(?:[^']|'')*'", m => { literals.Add(m.Value); return $"\u0001{literals.Count - 1}\u0002"; });

        s = Regex.Replace(s, @"\bSet\s+DateFormat\s+(\w+)", m => $"SET DateStyle = ISO, {m.Groups[1].Value.ToUpperInvariant()};", Blind);
        s = Regex.Replace(s, @"\bConvert\s*\(\s*Char\s*\(\s*(\d+)\s*\)\s*,\s*([^(),]+?)\s*,\s*21\s*\)",
                          "CAST(to_char($2, 'YYYY-MM-DD HH24:MI:SS.MS') AS char($1))", Blind);
        // Statements that follow each other without ';'
        string split = s;
        s = Regex.Replace(split, @"(?<!^\s*)(?<!;\s*)\b(Insert|Update|Delete)\b",
                          m => Depth(split, m.Index) == 0 ? ";" + m.Value : m.Value, Blind);

        foreach (Match m in Regex.Matches(s, @"\bTop\s+(\d+)\s+", Blind).Reverse())
        {
            int end = EndOfList(s, m.Index, false);
            s = s[..end] + " LIMIT " + m.Groups[1].Value + " " + s[end..];
            s = s.Remove(m.Index, m.Length);
        }
        foreach (Match m in Regex.Matches(s, @"\bSelect\b", Blind).Reverse())
            s = AliasesToAs(s, m.Index + m.Length);

        return Regex.Replace(s, "\u0001(\\d+)\u0002", m => literals[int.Parse(m.Groups[1].Value)]);
    }

    static int Depth(string s, int at) => s[..at].Count(c => c == '(') - s[..at].Count(c => c == ')');

    // Where the statement, or the parenthesis it stands in, ends; with atFrom, also at its FROM.
    static int EndOfList(string s, int start, bool atFrom, List<int> commas = null)
    {
        int depth = 0, i = start;
        for (; i < s.Length; i++)
        {
            char c = s[i];
            if (c == '(') depth++;
            else if (c == ')' && depth-- == 0) break;
            else if (depth != 0) continue;
            else if (c == ';') break;
            else if (c == ',') commas?.Add(i);
            else if (atFrom && !char.IsLetterOrDigit(s[i - 1]) && Regex.IsMatch(s.AsSpan(i), @"^From\b", Blind)) break;
        }
        return i;
    }

    // The select list's `alias = expression` items become `expression AS alias`.
    static string AliasesToAs(string s, int start)
    {
        var bounds = new List<int> { start - 1 };
        int end = EndOfList(s, start, true, bounds);
        bounds.Add(end);
        for (int k = bounds.Count - 1; k > 0; k--)
        {
            int a = bounds[k - 1] + 1, b = bounds[k];
            var item = Regex.Match(s[a..b], @"^(\s*)([A-Za-z_]\w*)\s*=(?![=<>])\s*(.*?)(\s*)$", RegexOptions.Singleline);
            if (item.Success)
                s = s[..a] + $"{item.Groups[1]}{item.Groups[3]} AS {item.Groups[2]}{item.Groups[4]}" + s[b..];
        }
        return s;
    }
}
