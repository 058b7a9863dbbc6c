/*
 * Assembles cell content from literal text and embedded formula pieces, with a mode field that
 * tracks whether output is at the start, inside a quoted string or just after a formula piece. In
 * formula mode, text is quoted and joined to formula pieces with &, and callers wrap each piece in
 * startFormula and endFormula. For example, "Speed ", piece X, then " m/s" gives ="Speed "&X&"
 * m/s". In literal mode everything is appended unchanged.
 */
using System;
using System.Linq;
using System.Text;
using Excel = Microsoft.Office.Interop.Excel;

namespace ExcelUnitRibbon
{
    class FormulaWriter
    {
        private bool asFormula;
        private bool containsFormula;
        private enum FormulaMode
        {
            StringLiteral,
            Start,
            InString,
            InFormula,
            InFormulaPart
        }
        private FormulaMode mode;
        private StringBuilder content = new StringBuilder();
        private String res;

        public FormulaWriter(bool asFormula)
        {
            this.asFormula = asFormula;
            if (asFormula)
            {
                content.Append('=');
                mode = FormulaMode.Start;
            }
            else
            {
                mode = FormulaMode.StringLiteral;
            }
        }

        public void startFormula()
        {
            containsFormula = true;
            switch (mode)
            {
                case FormulaMode.InString:
                    content.Append("\"&");
                    break;
                case FormulaMode.InFormula:
                    content.Append("&");
                    break;
                case FormulaMode.Start:
                    break;
            }

            // While in InFormulaPart, prepArg adds nothing and add skips quote doubling, so the
            // piece is written as given.
            mode = FormulaMode.InFormulaPart;
        }

        public void endFormula()
        {
            mode = FormulaMode.InFormula;
        }

        private void prepArg()
        {
            switch (mode)
            {
                case FormulaMode.Start:
                    content.Append('"');
                    mode = FormulaMode.InString;
                    break;
                case FormulaMode.InFormula:
                    content.Append("&\"");
                    mode = FormulaMode.InString;
                    break;
            }
        }

        public void add(char c)
        {
            add(c.ToString());
        }

        public void add(string s)
        {
            prepArg();
            // Quotes are doubled only inside a quoted literal of a formula; literal mode and
            // formula pieces get the text as given.
            if ((asFormula) && (mode == FormulaMode.InString))
            {
                content.Append(s.Replace("\"", "\"\""));
            }
            else
            {
                content.Append(s);
            }
        }

        public void add(int i)
        {
            prepArg();
            content.Append(i);
        }

        /// <summary>
        /// Closes the output: an empty formula becomes ="" and an open literal gets its closing
        /// quote. The result is kept, so repeated calls return the same text.
        /// </summary>
        public override String ToString()
        {
            if (res != null) return res;
            switch (mode)
            {
                case FormulaMode.Start:
                    content.Append("\"\"");
                    break;
                case FormulaMode.InString:
                    content.Append('"');
                    break;
            }

            // With no formula piece the output is one quoted literal, e.g. ="abc", which is
            // reduced to plain abc by dropping the leading =" and the trailing quote and undoing
            // the doubled quotes.
            if (asFormula && !containsFormula)
            {
                string r = content.ToString();
                // Text that is empty or begins with a quote, +, - or = keeps the formula form,
                // because as plain cell text such a leading character would be read as something
                // other than text.
                if (!(r.StartsWith("=\"\"") || r.StartsWith("=\"+") || r.StartsWith("=\"-") || r.StartsWith("=\"=")))
                {
                    r = r.Substring(2);
                    r = r.Substring(0, r.Length - 1);
                    r = r.Replace("\"\"", "\"");
                    return res = r;
                }
            }

            return res = content.ToString();
        }

        public bool empty
        {
            get
            {
                return (asFormula ? (mode == FormulaMode.Start) : (content.Length == 0));
            }
        }
    }
}
