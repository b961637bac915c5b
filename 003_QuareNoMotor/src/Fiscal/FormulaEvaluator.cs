/*
 * Turns a formula string into a tree of nodes once, then evaluates that tree against a context
 * that supplies variable values and extra functions. The Parser constructor tokenizes the whole
 * string into a list that ends in an end token. Parse then descends through comparison, additive,
 * multiplicative, unary and atom levels, each one advancing a shared token position. Evaluation
 * starts only after parsing has finished. Division by zero yields 0, and malformed input raises
 * FormulaException, which TryEval turns into false.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Evalúa fórmulas aritméticas de SUA/IMSS: +, -, *, /, paréntesis,
/// funciones (IF, MIN, MAX, ABS, INT, ROUND, TRUNC, TRUNCATE, FRAC y las del contexto),
/// comparaciones (=, &lt;&gt;, &lt;, &lt;=, &gt;, &gt;=) con resultado 1/0, y variables por nombre.
/// </summary>
public static class FormulaEvaluator
{
    /// <summary>
    /// A new parser is built on every call and no tree is cached, so repeated formulas are
    /// tokenized and parsed again each time.
    /// </summary>
    public static decimal Eval(string formula, IFormulaContext ctx)
        => new Parser(formula).Parse().Eval(ctx);

    public static bool TryEval(string formula, IFormulaContext ctx, out decimal value)
    {
        // The bare catch takes any exception, whether from parsing, evaluation or the context, and
        // reports it as false with value 0.
        try { value = Eval(formula, ctx); return true; }
        catch { value = 0; return false; }
    }

    private static bool eq(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

    // ===================== Árbol =====================
    internal abstract class Node { public abstract decimal Eval(IFormulaContext c); }
    private sealed class Num : Node { public decimal v; public override decimal Eval(IFormulaContext c) => v; }
    /// <summary>
    /// The name is looked up through the context on every evaluation, and unknown names are left to
    /// the context to handle.
    /// </summary>
    private sealed class Var : Node { public string name = ""; public override decimal Eval(IFormulaContext c) => c.ResolveVar(name); }
    private sealed class Neg : Node { public Node a = null!; public override decimal Eval(IFormulaContext c) => -a.Eval(c); }
    private sealed class Bin : Node
    {
        /// <summary>
        /// fn is set only for comparisons, and then op holds the placeholder '?'.
        /// </summary>
        public char op; public Node a = null!, b = null!; public string? fn;
        public override decimal Eval(IFormulaContext c)
        {
            // Both operands are evaluated before the operator is chosen, so both sides always run.
            var x = a.Eval(c); var y = b.Eval(c);
            if (fn != null)
                return fn switch
                {
                    "==" => x == y ? 1 : 0,
                    "<>" => x != y ? 1 : 0,
                    "<" => x < y ? 1 : 0,
                    "<=" => x <= y ? 1 : 0,
                    ">" => x > y ? 1 : 0,
                    ">=" => x >= y ? 1 : 0,
                    _ => throw new FormulaException($"Operador desconocido: {fn}"),
                };
            switch (op)
            {
                case '+': return x + y;
                case '-': return x - y;
                case '*': return x * y;
                // A zero divisor gives 0 rather than an exception, e.g. 5/0 → 0.
                case '/': return y == 0 ? 0 : x / y;
                default: throw new FormulaException($"Operador desconocido: {op}");
            }
        }
    }
    private sealed class Func : Node
    {
        /// <summary>
        /// This list is used only to require at least one argument; IF is handled earlier and
        /// context functions are exempt.
        /// </summary>
        private static readonly string[] Builtins = { "MIN", "MAX", "ABS", "INT", "ROUND", "TRUNC", "TRUNCATE", "FRAC" };

        public string name = ""; public List<Node> args = new();
        public override decimal Eval(IFormulaContext c)
        {
            // IF evalúa solo la rama elegida
            if (eq(name, "IF"))
                return args[0].Eval(c) != 0 ? args[1].Eval(c) : args[2].Eval(c);
            // Except for IF, all arguments are evaluated eagerly, left to right, before the
            // function is chosen.
            var a = args.Select(x => x.Eval(c)).ToArray();
            var key = name.ToUpperInvariant();
            // Context functions may take zero arguments, and arguments beyond the first are
            // ignored by ABS, INT, TRUNC and FRAC.
            if (a.Length == 0 && Builtins.Contains(key))
                throw new FormulaException($"{key}: requiere al menos 1 argumento");
            switch (key)
            {
                case "MIN": return a.Min();
                case "MAX": return a.Max();
                case "ABS": return Math.Abs(a[0]);
                // The second argument is cast to int, and the default is 2 decimals with midpoints
                // rounded away from zero: ROUND(2.345) → 2.35, ROUND(-2.5, 0) → -3.
                case "ROUND": return Math.Round(a[0], a.Length > 1 ? (int)a[1] : 2, MidpointRounding.AwayFromZero);
                case "INT":
                case "TRUNC":
                // Truncates toward zero, so INT(-3.7) → -3.
                case "TRUNCATE": return decimal.Truncate(a[0]);
                // The fraction keeps the sign of its input: FRAC(-3.7) → -0.7.
                case "FRAC": return a[0] - decimal.Truncate(a[0]);
            }
            // Names that are not built in go to the context with their original casing.
            return c.TryFunc(name, a, out var v) ? v : throw new FormulaException($"Función desconocida: {name}");
        }
    }

    // ===================== Tokenizer + Parser =====================
    internal sealed class Parser
    {
        private readonly string s;
        private int pos;
        private readonly List<(string type, string val)> toks = new();

        /// <summary>
        /// A null source becomes empty, and tokenizing runs here, so an invalid character throws
        /// while the Parser is being constructed.
        /// </summary>
        public Parser(string src) { s = src ?? ""; Tokenize(); }

        private void Tokenize()
        {
            for (int i = 0; i < s.Length; i++)
            {
                var ch = s[i];
                if (char.IsWhiteSpace(ch)) continue;
                // Any run of digits and dots becomes one token, and decimal.Parse in Atom decides
                // whether it is valid.
                if (char.IsDigit(ch) || (ch == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
                {
                    int st = i;
                    while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    // Steps back one character because the for loop's increment would otherwise
                    // skip the character after the token.
                    toks.Add(("NUM", s.Substring(st, i - st))); i--;
                }
                else if (char.IsLetter(ch) || ch == '_')
                {
                    // Palabra: función (si sigue "(") o variable.
                    int st = i;
                    while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_')) i++;
                    // Every word is tagged FUNC, and Atom later decides between a call and a
                    // variable by looking for "(".
                    toks.Add(("FUNC", s.Substring(st, i - st))); i--;
                }
                else if (ch == '<' && i + 1 < s.Length && (s[i + 1] == '=' || s[i + 1] == '>'))
                {
                    // Covers both "<=" and "<>", and the extra increment skips the second
                    // character.
                    toks.Add(("CMP", s.Substring(i, 2))); i += 1;
                }
                else if (ch == '>' && i + 1 < s.Length && s[i + 1] == '=')
                {
                    toks.Add(("CMP", ">=")); i += 1;
                }
                else if (ch == '=')
                {
                    // A single "=" is normalized to "==" so that it matches the comparison switch
                    // in Bin.
                    toks.Add(("CMP", "=="));
                }
                else if (ch == '<' || ch == '>')
                {
                    toks.Add(("CMP", ch.ToString()));
                }
                else if ("+-*/(),".IndexOf(ch) >= 0)
                {
                    toks.Add(("PUNC", ch.ToString()));
                }
                else throw new FormulaException($"Carácter no válido '{ch}' en la posición {i}");
            }
            // The end sentinel keeps Token from reading past the list and marks where parsing
            // should stop.
            toks.Add(("FIN", ""));
        }

        private (string type, string val) Token => toks[pos];
        private (string type, string val) Next() => toks[pos++];
        /// <summary>
        /// Only peeks at the current token and never consumes it.
        /// </summary>
        private bool AcceptOp(string v) => Token.type == "PUNC" && Token.val == v;

        public Node Parse()
        {
            // When only the end token is present, the formula is empty or whitespace and evaluates
            // to 0.
            if (toks.Count == 1) return new Num { v = 0 };
            var n = Expr();
            // Catches leftover tokens, e.g. "2 3" parses 2 and then fails on 3.
            if (Token.type != "FIN") throw new FormulaException($"Inesperado al final de la fórmula: {Token.val}");
            return n;
        }

        private Node Expr()
        {
            Node n = Sum();
            // Comparisons have the lowest precedence and chain left to right: "1 < 2 < 3" becomes
            // (1<2)=1, then 1<3 → 1.
            while (Token.type == "CMP")
            {
                var op = Next().val;
                var r = Sum();
                n = new Bin { op = '?', a = n, b = r, fn = op };
            }
            return n;
        }

        private Node Sum()
        {
            Node n = Term();
            while (AcceptOp("+") || AcceptOp("-"))
            {
                var op = Next().val[0];
                Node r = Term();
                // Builds the tree leftward, so 10-3-2 → (10-3)-2 = 5.
                n = new Bin { op = op, a = n, b = r };
            }
            return n;
        }

        private Node Term()
        {
            Node n = Unary();
            while (AcceptOp("*") || AcceptOp("/"))
            {
                var op = Next().val[0];
                Node r = Unary();
                n = new Bin { op = op, a = n, b = r };
            }
            return n;
        }

        private Node Unary()
        {
            // Unary minus binds tighter than * and /, so "-2*3" → (-2)*3, and the recursion allows
            // "--2" → 2; a leading "+" reaches Atom and throws.
            if (AcceptOp("-"))
            {
                Next();
                return new Neg { a = Unary() };
            }
            return Atom();
        }

        private Node Atom()
        {
            var t = Token;
            if (t.type == "NUM")
            {
                Next();
                // The invariant culture makes "." the decimal separator whatever the machine's
                // locale.
                return new Num { v = decimal.Parse(t.val, CultureInfo.InvariantCulture) };
            }
            if (t.type == "PUNC" && t.val == "(")
            {
                Next();
                var n = Expr();
                Expect(")");
                return n;
            }
            if (t.type == "FUNC")
            {
                // ¿es función?: "NOMBRE" seguido de "("; si no, variable
                Next();
                var name = t.val;
                if (Token.type == "PUNC" && Token.val == "(")
                {
                    Next();
                    var args = new List<Node>();
                    // Empty parentheses produce a call with no arguments.
                    if (!(Token.type == "PUNC" && Token.val == ")"))
                    {
                        args.Add(Expr());
                        while (Token.type == "PUNC" && Token.val == ",") { Next(); args.Add(Expr()); }
                    }
                    Expect(")");
                    return new Func { name = name, args = args };
                }
                return new Var { name = name };
            }
            throw new FormulaException($"Token no esperado: {t.type} '{t.val}'");
        }

        private void Expect(string v)
        {
            // Consumes the token only when it matches, and otherwise reports what was found.
            if (!(Token.type == "PUNC" && Token.val == v)) throw new FormulaException($"Falta '{v}', se encontró '{Token.val}'");
            Next();
        }
    }
}

public sealed class FormulaException : Exception
{
    /// <summary>
    /// The message is passed straight to the base Exception.
    /// </summary>
    public FormulaException(string m) : base(m) { }
}
