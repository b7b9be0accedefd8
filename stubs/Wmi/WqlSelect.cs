// Stand-in for WMI's WQL engine: parses "SELECT props FROM class [WHERE condition]" and tests instances of
// the repository against the condition (AND, OR, NOT, parentheses, = != <> < > <= >=, IS [NOT] NULL;
// string literals in '' or "" with backslash escapes, numbers, TRUE, FALSE, NULL; strings compare
// case-insensitively, as in WMI).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace System.Management
{
	internal sealed class WqlSelect
	{
		private readonly List<string> tokens;
		private int pos;
		private Func<WmiRepository.Instance, bool> condition;

		public string ClassName { get; private set; }

		/// <summary>The selected property names, or null for "*".</summary>
		public string[] Properties { get; private set; }

		private WqlSelect(List<string> tokens)
		{
			this.tokens = tokens;
		}

		public bool Matches(WmiRepository.Instance instance)
		{
			return condition == null || condition(instance);
		}

		public static WqlSelect Parse(string text)
		{
			var q = new WqlSelect(Tokenize(text ?? string.Empty));
			// Only SELECT queries parse in this stub; WMI also accepts ASSOCIATORS OF and
			// REFERENCES OF queries, which throw ManagementException here.
			q.Expect("select");
			var props = new List<string>();
			if (q.Peek() == "*")
				q.pos++;
			else
			{
				props.Add(q.Next());
				while (q.Peek() == ",")
				{
					q.pos++;
					props.Add(q.Next());
				}
			}
			q.Properties = props.Count == 0 ? null : props.ToArray();
			q.Expect("from");
			q.ClassName = q.Next();
			if (q.Peek() != null)
			{
				q.Expect("where");
				q.condition = q.ParseOr();
			}
			if (q.Peek() != null)
				throw Invalid();
			return q;
		}

		private static ManagementException Invalid()
		{
			return new ManagementException("Invalid query ");
		}

		private string Peek()
		{
			return pos < tokens.Count ? tokens[pos] : null;
		}

		private string Next()
		{
			if (pos >= tokens.Count)
				throw Invalid();
			return tokens[pos++];
		}

		private bool IsKeyword(string word)
		{
			return string.Equals(Peek(), word, StringComparison.OrdinalIgnoreCase);
		}

		private void Expect(string word)
		{
			if (!IsKeyword(word))
				throw Invalid();
			pos++;
		}

		private Func<WmiRepository.Instance, bool> ParseOr()
		{
			var left = ParseAnd();
			while (IsKeyword("or"))
			{
				pos++;
				var l = left;
				var r = ParseAnd();
				left = i => l(i) || r(i);
			}
			return left;
		}

		private Func<WmiRepository.Instance, bool> ParseAnd()
		{
			var left = ParseNot();
			while (IsKeyword("and"))
			{
				pos++;
				var l = left;
				var r = ParseNot();
				left = i => l(i) && r(i);
			}
			return left;
		}

		private Func<WmiRepository.Instance, bool> ParseNot()
		{
			if (IsKeyword("not"))
			{
				pos++;
				var inner = ParseNot();
				return i => !inner(i);
			}
			if (Peek() == "(")
			{
				pos++;
				var inner = ParseOr();
				if (Next() != ")")
					throw Invalid();
				return inner;
			}
			var property = Next();
			if (IsKeyword("is"))
			{
				pos++;
				var negate = IsKeyword("not");
				if (negate)
					pos++;
				Expect("null");
				return i => (i.Get(property) == null) != negate;
			}
			var op = Next();
			var literal = Literal(Next());
			return i => Compare(i.Get(property), op, literal);
		}

		private static object Literal(string token)
		{
			if (token[0] == '\'' || token[0] == '"')
				return token.Substring(1);
			if (string.Equals(token, "null", StringComparison.OrdinalIgnoreCase))
				return null;
			if (string.Equals(token, "true", StringComparison.OrdinalIgnoreCase))
				return true;
			if (string.Equals(token, "false", StringComparison.OrdinalIgnoreCase))
				return false;
			decimal number;
			if (decimal.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
				return number;
			throw Invalid();
		}

		private static bool Compare(object value, string op, object literal)
		{
			int cmp;
			if (literal == null || value == null)
			{
				var same = literal == null && value == null;
				if (op == "=")
					return same;
				if (op == "!=" || op == "<>")
					return !same && literal == null;
				return false;
			}
			if (literal is bool)
				cmp = Convert.ToBoolean(value).CompareTo((bool)literal);
			else if (literal is decimal)
				cmp = Convert.ToDecimal(value, CultureInfo.InvariantCulture).CompareTo((decimal)literal);
			else
				cmp = string.Compare(Convert.ToString(value, CultureInfo.InvariantCulture), (string)literal, StringComparison.OrdinalIgnoreCase);
			switch (op)
			{
				case "=": return cmp == 0;
				case "!=":
				case "<>": return cmp != 0;
				case "<": return cmp < 0;
				case ">": return cmp > 0;
				case "<=": return cmp <= 0;
				case ">=": return cmp >= 0;
				// An operator such as LIKE is taken by the parser but rejected here only when
				// neither side is null, and yields false otherwise, unlike WMI, which evaluates
				// LIKE patterns.
				default: throw Invalid();
			}
		}

		/// <summary>Splits the text into words, numbers, operators and string literals (kept with their opening quote, unescaped).</summary>
		private static List<string> Tokenize(string text)
		{
			var result = new List<string>();
			int i = 0;
			while (i < text.Length)
			{
				char c = text[i];
				if (char.IsWhiteSpace(c))
				{
					i++;
				}
				else if (c == '\'' || c == '"')
				{
					var sb = new StringBuilder().Append(c);
					i++;
					while (true)
					{
						if (i >= text.Length)
							throw Invalid();
						if (text[i] == '\\' && i + 1 < text.Length)
						{
							sb.Append(text[i + 1]);
							i += 2;
						}
						else if (text[i] == c)
						{
							i++;
							break;
						}
						else
							sb.Append(text[i++]);
					}
					result.Add(sb.ToString());
				}
				else if ("(),*".IndexOf(c) >= 0)
				{
					result.Add(c.ToString());
					i++;
				}
				else if ("=!<>".IndexOf(c) >= 0)
				{
					var two = i + 1 < text.Length ? text.Substring(i, 2) : null;
					if (two == "!=" || two == "<>" || two == "<=" || two == ">=")
					{
						result.Add(two);
						i += 2;
					}
					else if (c == '!')
						throw Invalid();
					else
					{
						result.Add(c.ToString());
						i++;
					}
				}
				else
				{
					int start = i;
					while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_' || text[i] == '.' || text[i] == '-'))
						i++;
					if (i == start)
						throw Invalid();
					result.Add(text.Substring(start, i - start));
				}
			}
			return result;
		}
	}
}
