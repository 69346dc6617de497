// Stand-in for the engine's DRATAREX formula parser: Excel-style formulas whose names are
// [bracketed] model items, with functions, operators, numbers, strings and {constant lists}.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ModelMakerEngine
{
    public static partial class NativeParser
    {
        static readonly Regex thousands = new Regex(@"^\s*-?\d{1,3}(,\d{3})+(\.\d+)?%?\s*$");
        static readonly Regex token = new Regex(@"\G\s*(?:(?<n>(\d+\.?\d*|\.\d+)(e[+-]?\d+)?)|(?<s>""([^""]|"""")*"")|(?<r>\[[^\[\]]*\])|(?<f>[A-Za-z_][\w.]*)\s*(?=\()|(?<b>TRUE|FALSE)(?![\w(])|(?<o><>|<=|>=|[-–+*/^&=<>%(),;{}]))", RegexOptions.IgnoreCase);
        /// <summary>Items every model has without defining them.</summary>
        public static readonly HashSet<string> BuiltInItems = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "Period number", "Model period start", "Model period end" };
        static readonly HashSet<string> lagged = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "BEG", "PREVIOUSVALUE", "DELAY" };

        /// <summary>True when the text is one well-formed formula.</summary>
        public static bool IsValidDRATAREXFormula(string formula)
        {
            if (string.IsNullOrWhiteSpace(formula)) return false;
            if (thousands.IsMatch(formula)) return true;
            var t = Tokens(formula);
            if (t == null) return false;
            var p = new Parse { T = t };
            return p.Expr() && p.I == t.Count;
        }

        /// <summary>The distinct names in brackets, optionally leaving out those inside BEG, PREVIOUSVALUE or DELAY.</summary>
        public static List<string> References(string formula, bool skipLagged = false)
        {
            var res = new List<string>();
            var stack = new Stack<bool>();
            var t = Tokens(formula ?? "") ?? Regex.Matches(formula ?? "", @"\[[^\[\]]*\]").Cast<Match>().Select(m => m.Value).ToList();
            for (int i = 0; i < t.Count; i++)
            {
                var s = t[i];
                if (s == "(") stack.Push(i > 0 && lagged.Contains(t[i - 1]) || stack.Count > 0 && stack.Peek());
                else if (s == ")" && stack.Count > 0) stack.Pop();
                else if (s.StartsWith("[") && !(skipLagged && stack.Count > 0 && stack.Peek()))
                {
                    var n = s.Trim('[', ']').Trim();
                    if (n != "" && !res.Contains(n, StringComparer.OrdinalIgnoreCase)) res.Add(n);
                }
            }
            return res;
        }

        static List<string> Tokens(string f)
        {
            var res = new List<string>();
            int pos = 0;
            while (pos < f.Length)
            {
                if (f.Substring(pos).Trim() == "") break;
                var m = token.Match(f, pos);
                if (!m.Success) return null;
                res.Add(m.Value.Trim().Replace('–', '-'));
                pos += m.Length;
            }
            return res;
        }

        partial class Parse
        {
            internal List<string> T; internal int I;
            string Peek => I < T.Count ? T[I] : "";
            bool Eat(params string[] ops) { if (ops.Contains(Peek, StringComparer.OrdinalIgnoreCase)) { I++; return true; } return false; }
            bool Binary(Func<bool> next, params string[] ops) { if (!next()) return false; while (Eat(ops)) if (!next()) return false; return true; }
            internal bool Expr() => Binary(Concat, "=", "<>", "<", ">", "<=", ">=");
            bool Concat() => Binary(Add, "&");
            bool Add() => Binary(Mul, "+", "-");
            bool Mul() => Binary(Pow, "*", "/");
            bool Pow() => Binary(Unary, "^");
            bool Unary() => Eat("-", "+") ? Unary() : Postfix();
            bool Postfix() { if (!Primary()) return false; Eat("%"); return true; }
            bool Primary()
            {
                var s = Peek;
                if (s == "") return false;
                if (s == "(") { I++; return Expr() && Eat(")"); }
                if (s == "{")
                {
                    I++;
                    do { Eat("-"); if (!(char.IsDigit(Peek.FirstOrDefault()) || Peek.StartsWith(".") || Peek.StartsWith("\""))) return false; I++; Eat("%"); } while (Eat(",", ";"));
                    return Eat("}");
                }
                if (char.IsDigit(s[0]) || s[0] == '.' || s[0] == '"' || s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) || s.Equals("FALSE", StringComparison.OrdinalIgnoreCase)) { I++; return true; }
                if (s[0] == '[') { I++; return s.Trim('[', ']').Trim() != ""; }
                if (char.IsLetter(s[0]) || s[0] == '_')
                {
                    I += 2; // name and "("
                    if (Eat(")")) return true;
                    do if (!Expr()) return false; while (Eat(",", ";"));
                    return Eat(")");
                }
                return false;
            }
        }
    }
}
