/*
 * Builds the text of one spreadsheet function call, such as =NAME(a;b), in a single StringBuilder.
 * The constructor writes the name and the opening parenthesis. Each add method writes one
 * argument, preceded by the list separator, and ToString closes the call and caches the result.
 */
using System;
using System.Linq;
using System.Text;

namespace ExcelUnitRibbon
{
    class FormulaFormatter
    {
        private String res;
        private StringBuilder sb = new StringBuilder();
        private bool firstArg = true;

        public FormulaFormatter(string formulaName, bool startWithEqualSign = true)
        {
            if (startWithEqualSign)
            {
                sb.Append('=');
            }
            sb.Append(formulaName);
            sb.Append('(');
        }

        private void prepArg()
        {
            if (firstArg)
            {
                firstArg = false;
            }
            else
            {
                sb.Append(ExcelFormatting.ListSeparator());
            }
        }

        public void addStringArg(String s)
        {
            prepArg();
            sb.Append('\"');
            // Embedded quotes are doubled so the argument stays one string literal, e.g. a"b
            // becomes "a""b".
            sb.Append(s.Replace("\"", "\"\""));
            sb.Append('\"');
        }

        public void addArg(String s)
        {
            prepArg();
            sb.Append(s);
        }

        public void addArg()
        {
            prepArg();
        }

        public void addArg(int i)
        {
            prepArg();
            sb.Append(i);
        }

        public void addArg(double d)
        {
            addArg(ExcelFormatting.FormatDouble(d));
        }

        public override String ToString()
        {
            // The closing parenthesis is appended only once, so arguments added after the first
            // call do not appear in the returned text.
            if (res == null)
            {
                sb.Append(')');
                res = sb.ToString();
            }

            return res;
        }
    }
}
