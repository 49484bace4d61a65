// Stand-in for Infragistics (Infragistics.Win.UltraWinCalcManager): works out the grid's column
// and summary formulas: numbers, [column] references, + - * /, parentheses and the aggregates
// sum, avg, min, max and count over a column. Written for the program's callers; not the
// vendor's code.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Infragistics.Win.UltraWinCalcManager
{
    /// <summary>
    /// The library's formula language has many more functions and operators. Here only numbers,
    /// [column] references, + - * /, parentheses and sum, avg, average, min, max and count are
    /// read, and anything else throws FormatException.
    /// </summary>
    internal sealed class FormulaEvaluator
    {
        private readonly string _text;
        private readonly Func<string, object> _rowValue;
        private readonly Func<string, IEnumerable<object>> _columnValues;
        private int _pos;

        private FormulaEvaluator(string text, Func<string, object> rowValue, Func<string, IEnumerable<object>> columnValues)
        {
            _text = text;
            _rowValue = rowValue;
            _columnValues = columnValues;
        }

        /// <summary>
        /// Value of the formula; rowValue reads a column of the current row (null outside a row),
        /// columnValues reads a column over all rows. Throws on a formula it cannot work out.
        /// </summary>
        public static object Evaluate(string formula, Func<string, object> rowValue, Func<string, IEnumerable<object>> columnValues)
        {
            FormulaEvaluator parser = new FormulaEvaluator(formula ?? string.Empty, rowValue, columnValues);
            object value = parser.Expression();
            parser.SkipSpaces();
            if (parser._pos < parser._text.Length)
            {
                throw new FormatException("Unexpected text in formula: " + formula);
            }
            return value;
        }

        public static object Aggregate(string function, IEnumerable<object> values)
        {
            decimal sum = 0m;
            int count = 0;
            decimal? min = null, max = null;
            foreach (object value in values)
            {
                if (value == null || value == DBNull.Value || (value is string && ((string)value).Length == 0))
                {
                    continue;
                }
                decimal d = Convert.ToDecimal(value, CultureInfo.CurrentCulture);
                sum += d;
                count++;
                min = min.HasValue ? Math.Min(min.Value, d) : d;
                max = max.HasValue ? Math.Max(max.Value, d) : d;
            }
            switch (function.ToLowerInvariant())
            {
                case "sum": return sum;
                case "count": return (decimal)count;
                case "avg":
                case "average": return count == 0 ? 0m : sum / count;
                case "min": return min ?? 0m;
                case "max": return max ?? 0m;
                default: throw new FormatException("Unknown function: " + function);
            }
        }

        private object Expression()
        {
            object left = Term();
            while (true)
            {
                char op = Peek();
                if (op != '+' && op != '-')
                {
                    return left;
                }
                _pos++;
                decimal right = Number(Term());
                left = op == '+' ? Number(left) + right : Number(left) - right;
            }
        }

        private object Term()
        {
            object left = Factor();
            while (true)
            {
                char op = Peek();
                if (op != '*' && op != '/')
                {
                    return left;
                }
                _pos++;
                decimal right = Number(Factor());
                left = op == '*' ? Number(left) * right : Number(left) / right;
            }
        }

        private object Factor()
        {
            char c = Peek();
            if (c == '-' || c == '+')
            {
                _pos++;
                decimal value = Number(Factor());
                return c == '-' ? -value : value;
            }
            if (c == '(')
            {
                _pos++;
                object value = Expression();
                Expect(')');
                return value;
            }
            if (c == '[')
            {
                string name = Reference();
                if (_rowValue == null)
                {
                    throw new FormatException("A column reference needs a row: " + name);
                }
                return _rowValue(name);
            }
            if (char.IsDigit(c) || c == '.')
            {
                int start = _pos;
                while (_pos < _text.Length && (char.IsDigit(_text[_pos]) || _text[_pos] == '.'))
                {
                    _pos++;
                }
                return decimal.Parse(_text.Substring(start, _pos - start), CultureInfo.InvariantCulture);
            }
            if (char.IsLetter(c))
            {
                int start = _pos;
                while (_pos < _text.Length && char.IsLetter(_text[_pos]))
                {
                    _pos++;
                }
                string function = _text.Substring(start, _pos - start);
                Expect('(');
                SkipSpaces();
                string column = Reference();
                Expect(')');
                return Aggregate(function, _columnValues(column));
            }
            throw new FormatException("Unexpected character in formula: " + _text);
        }

        private string Reference()
        {
            Expect('[');
            int end = _text.IndexOf(']', _pos);
            if (end < 0)
            {
                throw new FormatException("Missing ] in formula: " + _text);
            }
            string name = _text.Substring(_pos, end - _pos).Trim();
            _pos = end + 1;
            return name;
        }

        private static decimal Number(object value)
        {
            if (value == null || value == DBNull.Value)
            {
                return 0m;
            }
            return Convert.ToDecimal(value, CultureInfo.CurrentCulture);
        }

        private char Peek()
        {
            SkipSpaces();
            return _pos < _text.Length ? _text[_pos] : '\0';
        }

        private void Expect(char c)
        {
            if (Peek() != c)
            {
                throw new FormatException("Expected '" + c + "' in formula: " + _text);
            }
            _pos++;
        }

        private void SkipSpaces()
        {
            while (_pos < _text.Length && char.IsWhiteSpace(_text[_pos]))
            {
                _pos++;
            }
        }
    }
}
