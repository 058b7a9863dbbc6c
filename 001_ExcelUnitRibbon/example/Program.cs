using ExcelUnitLib;
using System;
using System.Linq;
using System.Windows.Forms;

namespace ExcelUnitRibbon.Example
{
    /// <summary>
    /// Does Excel's part: starts the add-in with the stand-in Excel Application, then calls each of
    /// the add-in's jobs once on sample input, as its ribbon would, and prints the results.
    /// </summary>
    static class Program
    {
        static void Main()
        {
            new ThisAddIn(new Microsoft.Office.Interop.Excel.Application());

            Console.WriteLine("FormatDouble(-1.25): " + ExcelFormatting.FormatDouble(-1.25));
            Console.WriteLine("FormatDoubleArray(1.5, 2, 3): " + ExcelFormatting.FormatDoubleArray(new[] { 1.5, 2, 3 }));
            Console.WriteLine("ListSeparator: " + ExcelFormatting.ListSeparator());
            Console.WriteLine("EvaluateDouble(2.5): " + ExcelFormatting.EvaluateDouble("2.5"));
            try
            {
                ExcelFormatting.EvaluateDouble("#DIV/0!");
            }
            catch (Exception e)
            {
                Console.WriteLine("EvaluateDouble(#DIV/0!): " + e.Message);
            }
            // Semicolons separate rows, so this is a three-row column, and 3 is the number of
            // values the call is told to expect.
            Console.WriteLine("EvaluateDoubleArray({1;2;3}, 3): " + string.Join(" ", ExcelFormatting.EvaluateDoubleArray("{1;2;3}", 3)));

            using (Form form = new Form())
            {
                form.Show();
                Console.WriteLine("PickRange: " + ExcelFormatting.PickRange(form, "temperatures", "B2"));
            }

            // The result is =CONVERT(1.5,"C","F"), with the text arguments in quotes.
            FormulaFormatter formula = new FormulaFormatter("CONVERT");
            formula.addArg(1.5);
            formula.addStringArg("C");
            formula.addStringArg("F");
            Console.WriteLine("FormulaFormatter: " + formula);

            // Asked for a formula, the literal part and the formula part are joined as
            // ="Temperature "&UPPER(B1).
            HeaderFormatter header = HeaderFormatterFactory.GetHeaderFormatter(true);
            header.add(new HeaderFormatterElementString(HeaderFormatterElementType.Quantity, "Temperature"));
            HeaderFormatterElementFormula unit = new HeaderFormatterElementFormula(HeaderFormatterElementType.WantedUnit, "UPPER");
            unit.addArg("B1");
            header.add(unit);
            Console.WriteLine("Header as formula: " + header);

            foreach (bool vertical in new[] { false, true })
            {
                // Across, 3 x 5 prints Row 2, Col 7; down swaps the counts to 5 x 3 and prints Row
                // 7, Col 2.
                Orienter orienter = OrienterFactory.getOrienter(vertical, 3, 5);
                orienter.SetRowCol(2, 7);
                Console.WriteLine((vertical ? "Down" : "Across") + " 3 x 5, SetRowCol(2, 7): " + orienter.RowCount + " x "
                    + orienter.ColCount + ", Row " + orienter.Row + ", Col " + orienter.Col);
            }

            Console.WriteLine("Header layouts: " + string.Join(", ", HeaderTypeItem.headerTypeItems.Select(item => item.ToString())));
            Console.WriteLine("Unit placements: " + string.Join(", ", UnitPlacement.unitPlacementTypeNames));
        }
    }
}
