// A plain stand-in for Excel, the program that hosts the add-in: there is no Excel and no COM here.
// It holds only the members that the add-in calls, and has no sheet, no functions, no workbook and
// no window. Microsoft.Office.Core and Microsoft.Office.Tools.Ribbon are only named by using lines.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Core { }

namespace Microsoft.Office.Tools.Ribbon { }

namespace Microsoft.Office.Interop.Excel
{
    public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }

    public class Window
    {
        public int Hwnd;
    }

    public class Application
    {
        // The codes that Evaluate gives for Excel's error literals.
        private static readonly Dictionary<string, int> errorCodes = new Dictionary<string, int>
        {
            { "#NULL!", unchecked((int)0x800A07D0) },
            { "#DIV/0!", unchecked((int)0x800A07D7) },
            { "#VALUE!", unchecked((int)0x800A07DF) },
            { "#REF!", unchecked((int)0x800A07E7) },
            { "#NAME?", unchecked((int)0x800A07ED) },
            { "#NUM!", unchecked((int)0x800A07F4) },
            { "#N/A", unchecked((int)0x800A07FA) },
        };

        public bool UseSystemSeparators = true;
        public string DecimalSeparator = ".";
        // English Excel's list separator (5), array braces (12, 13) and array column separator (14).
        public Dictionary<int, string> International = new Dictionary<int, string>
        {
            { 5, "," }, { 12, "{" }, { 13, "}" }, { 14, "," },
        };
        public bool DisplayAlerts = true;
        public Window ActiveWindow = null;
        public object ActiveWorkbook = null;

        /// <summary>
        /// A number, quoted text, an error literal or an array constant such as {1,2;3,4}, which
        /// gives a 1-based object[,]; anything else gives #NAME?.
        /// </summary>
        public object Evaluate(object Name)
        {
            string s = Name.ToString().Trim();
            if (!(s.StartsWith("{") && s.EndsWith("}")))
            {
                return Constant(s);
            }
            List<List<string>> rows = new List<List<string>> { new List<string>() };
            StringBuilder element = new StringBuilder();
            bool quoted = false;
            foreach (char c in s.Substring(1, s.Length - 2) + ",")
            {
                if (c == '"') quoted = !quoted;
                if (quoted || (c != ',' && c != ';'))
                {
                    element.Append(c);
                    continue;
                }
                rows[rows.Count - 1].Add(element.ToString());
                element.Clear();
                if (c == ';') rows.Add(new List<string>());
            }
            int nCol = rows[0].Count;
            object[,] r = (object[,])Array.CreateInstance(typeof(object), new[] { rows.Count, nCol }, new[] { 1, 1 });
            for (int i = 0; i < rows.Count; i++)
            {
                if (rows[i].Count != nCol) return errorCodes["#VALUE!"];
                for (int j = 0; j < nCol; j++)
                {
                    r[i + 1, j + 1] = Constant(rows[i][j].Trim());
                }
            }
            return r;
        }

        private static object Constant(string s)
        {
            double d;
            int code;
            if (s.Length >= 2 && s.StartsWith("\"") && s.EndsWith("\""))
                return s.Substring(1, s.Length - 2).Replace("\"\"", "\"");
            if (s.Length > 0 && (char.IsDigit(s[s.Length - 1]) || s.EndsWith("."))
                && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
                return d;
            if (errorCodes.TryGetValue(s.ToUpperInvariant(), out code))
                return code;
            return errorCodes["#NAME?"];
        }

        /// <summary>
        /// The stand-in holds no workbook, so no macro can be found.
        /// </summary>
        public object Run(object Macro, object Arg1)
        {
            throw new COMException("Cannot run the macro '" + Macro + "'", unchecked((int)0x800A03EC));
        }

        /// <summary>
        /// Asks on the console and reads the answer, a formula in R1C1 style, from standard input.
        /// End of input is Cancel and gives false.
        /// </summary>
        public object InputBox(string Prompt, object Title, object Default, object Left, object Top,
            object HelpFile, object HelpContextID, object Type)
        {
            Console.WriteLine(Title);
            Console.WriteLine(Prompt);
            Console.WriteLine(Default);
            string line = Console.ReadLine();
            return line == null ? (object)false : line;
        }

        /// <summary>
        /// From R1C1 to A1 style each RnCm reference becomes $column$row; any other conversion gives
        /// the formula back unchanged.
        /// </summary>
        public object ConvertFormula(object Formula, XlReferenceStyle FromReferenceStyle,
            object ToReferenceStyle, object ToAbsolute, object RelativeTo)
        {
            if (FromReferenceStyle != XlReferenceStyle.xlR1C1 || !XlReferenceStyle.xlA1.Equals(ToReferenceStyle))
            {
                return Formula;
            }
            return Regex.Replace((string)Formula, @"\bR(\d+)C(\d+)\b", m =>
            {
                string column = "";
                for (int n = int.Parse(m.Groups[2].Value); n > 0; n = (n - 1) / 26)
                {
                    column = (char)('A' + (n - 1) % 26) + column;
                }
                return "$" + column + "$" + m.Groups[1].Value;
            });
        }
    }
}
