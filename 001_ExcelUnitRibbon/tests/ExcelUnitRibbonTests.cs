using ExcelUnitLib;
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace ExcelUnitRibbon.Tests
{
    /// <summary>
    /// Starts the add-in with the stand-in Excel Application, as Excel does, and calls its jobs as
    /// its ribbon does. One class, so that the tests never share Excel's console or the add-in's
    /// cached separators between threads.
    /// </summary>
    public class ExcelUnitRibbonTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test starts with a fresh Application
        /// in Globals.ThisAddIn.
        /// </summary>
        public ExcelUnitRibbonTests()
        {
            new ThisAddIn(new Microsoft.Office.Interop.Excel.Application());
        }

        /// <summary>
        /// ThrowsAny passes for any exception type, derived ones included, and fails if the job
        /// returns normally; only the message is handed back.
        /// </summary>
        private static string ErrorOf(Action job)
        {
            return Assert.ThrowsAny<Exception>(job).Message;
        }

        [Fact]
        public void NumbersAreWrittenInExcelsSeparators()
        {
            Assert.Equal("-1.25", ExcelFormatting.FormatDouble(-1.25));
            Assert.Equal("1E+20", ExcelFormatting.FormatDouble(1e20));
            Assert.Equal("{1.5,-2,3}", ExcelFormatting.FormatDoubleArray(new[] { 1.5, -2, 3 }));
            Assert.Equal(",", ExcelFormatting.ListSeparator());
        }

        [Fact]
        public void EvaluateDoubleReadsANumberOrAOneElementArray()
        {
            Assert.Equal(2.5, ExcelFormatting.EvaluateDouble("2.5"));
            Assert.Equal(4, ExcelFormatting.EvaluateDouble("{4}"));
        }

        [Fact]
        public void EvaluateDoubleReportsWhatIsNotAReal()
        {
            foreach (string error in new[] { "#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A" })
            {
                Assert.Equal(error, ErrorOf(() => ExcelFormatting.EvaluateDouble(error)));
            }
            Assert.Equal("Value must be real number", ErrorOf(() => ExcelFormatting.EvaluateDouble("\"abc\"")));
            Assert.Equal("No value specified", ErrorOf(() => ExcelFormatting.EvaluateDouble("")));
        }

        [Fact]
        public void EvaluateDoubleArrayReadsARowOrAColumn()
        {
            // A row {1,2,3} and a column {1;2;3} both read as the same flat array.
            Assert.Equal(new double[] { 1, 2, 3 }, ExcelFormatting.EvaluateDoubleArray("{1,2,3}", 3));
            Assert.Equal(new double[] { 1, 2, 3 }, ExcelFormatting.EvaluateDoubleArray("{1;2;3}", 3));
        }

        [Fact]
        public void EvaluateDoubleArrayReportsWhatIsNotARowOrColumnOfReals()
        {
            // A count other than the one asked for fails for a row and for a column alike.
            Assert.Equal("Unexpected number of values", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("{1,2}", 3)));
            Assert.Equal("Unexpected number of values", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("{1;2}", 3)));
            Assert.Equal("Array contains non-real elements", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("{1,\"a\",3}", 3)));
            Assert.Equal("Array contains non-real elements", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("{1;\"a\";3}", 3)));
            // A two-by-two table is neither a row nor a column, whatever count is asked, and a
            // plain number such as 5 is not an array either.
            Assert.Equal("Value must be real array", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("{1,2;3,4}", 2)));
            Assert.Equal("Value must be real array", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("5", 1)));
            // An error literal keeps its own text as the message, and null input reports that no
            // value was given.
            Assert.Equal("#N/A", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray("#N/A", 1)));
            Assert.Equal("No value specified", ErrorOf(() => ExcelFormatting.EvaluateDoubleArray(null, 1)));
        }

        /// <summary>
        /// Answers Excel's InputBox, noting whether the form was visible while it asked.
        /// </summary>
        private class Answer : StringReader
        {
            private readonly Form form;
            /// <summary>
            /// Stays null until ReadLine runs, so a test can tell that the question was never
            /// asked.
            /// </summary>
            internal bool? formVisibleWhileAsked;

            internal Answer(Form form, string text) : base(text)
            {
                this.form = form;
            }

            public override string ReadLine()
            {
                // InputBox reads its answer while it is asking, so this records the form's
                // visibility at that moment.
                formVisibleWhileAsked = form.Visible;
                return base.ReadLine();
            }
        }

        [Fact]
        public void PickRangeHidesTheFormWhileTheUserPicksARange()
        {
            // The console streams are process-wide; they are saved here and put back in finally,
            // so later tests see the real console.
            TextReader input = Console.In;
            TextWriter output = Console.Out;
            try
            {
                using (Form form = new Form())
                {
                    form.Show();
                    StringWriter asked = new StringWriter();
                    Console.SetOut(asked);
                    Answer answer = new Answer(form, "=R1C1:R3C28\n");
                    Console.SetIn(answer);
                    Assert.Equal("$A$1:$AB$3", ExcelFormatting.PickRange(form, "temperatures", "B2"));
                    // Assert.False also fails on null, so this check proves as well that InputBox
                    // was reached.
                    Assert.False(answer.formVisibleWhileAsked);
                    Assert.True(form.Visible);
                    Assert.Contains("=B2", asked.ToString());

                    // End of input is Cancel, which gives back the default.
                    Console.SetIn(new StringReader(""));
                    Assert.Equal("B2", ExcelFormatting.PickRange(form, "temperatures", "B2"));
                    Assert.True(form.Visible);
                }
            }
            finally
            {
                Console.SetIn(input);
                Console.SetOut(output);
            }
        }

        [Fact]
        public void FormulaFormatterBuildsAFunctionCallOnce()
        {
            FormulaFormatter formula = new FormulaFormatter("CONVERT");
            formula.addArg(1.5);
            formula.addStringArg("deg\"C");
            // An argument with no value leaves an empty slot, which is the ,, before 2.
            formula.addArg();
            formula.addArg(2);
            Assert.Equal("=CONVERT(1.5,\"deg\"\"C\",,2)", formula.ToString());
            // A second ToString must give the same text, not a call built twice.
            Assert.Equal("=CONVERT(1.5,\"deg\"\"C\",,2)", formula.ToString());
        }

        private static HeaderFormatterElementFormula Upper(HeaderFormatterElementType type)
        {
            HeaderFormatterElementFormula formula = new HeaderFormatterElementFormula(type, "UPPER");
            formula.addArg("B1");
            return formula;
        }

        private static string Header(bool asFormula, params HeaderFormatterElement[] elements)
        {
            HeaderFormatter header = HeaderFormatterFactory.GetHeaderFormatter(asFormula);
            foreach (HeaderFormatterElement element in elements)
            {
                header.add(element);
            }
            return header.ToString();
        }

        [Fact]
        public void HeaderJoinsItsPartsInTheOrderOfTheirTypes()
        {
            // The unit is added before the quantity but written after it, following the order of
            // HeaderFormatterElementType.
            Assert.Equal("Mass kg", Header(false,
                new HeaderFormatterElementString(HeaderFormatterElementType.WantedUnit, "kg"),
                new HeaderFormatterElementString(HeaderFormatterElementType.Quantity, "Mass")));
            // A quote in literal text is doubled, and the space between two parts is joined into
            // the literal before the &.
            Assert.Equal("=\"a\"\"b \"&UPPER(B1)", Header(true,
                new HeaderFormatterElementString(HeaderFormatterElementType.Quantity, "a\"b"),
                Upper(HeaderFormatterElementType.WantedUnit)));
            Assert.Equal("=UPPER(B1)&\" kg\"", Header(true,
                Upper(HeaderFormatterElementType.Quantity),
                new HeaderFormatterElementString(HeaderFormatterElementType.WantedUnit, "kg")));
        }

        [Fact]
        public void HeaderFormulaOfLiteralTextOnlyCollapsesToText()
        {
            // With literal text only, the formula form gives plain text with its quotes left as
            // they are, while -5 and empty text keep the ="..." form.
            Assert.Equal("say \"hi\"", Header(true, new HeaderFormatterElementString(HeaderFormatterElementType.Title, "say \"hi\"")));
            Assert.Equal("=\"-5\"", Header(true, new HeaderFormatterElementString(HeaderFormatterElementType.Title, "-5")));
            Assert.Equal("=\"\"", Header(true));
        }

        [Fact]
        public void OrienterLaysATableAcrossOrDown()
        {
            Orienter across = OrienterFactory.getOrienter(false, 3, 5);
            across.SetRowCol(2, 7);
            // Across, Y and X equal Row and Col; SetXY(4, 9) then sets X to 4 and Y to 9.
            Assert.Equal(new[] { 3, 5, 2, 7, 2, 7 }, new[] { across.RowCount, across.ColCount, across.Row, across.Col, across.Y, across.X });
            across.SetXY(4, 9);
            Assert.Equal(new[] { 9, 4 }, new[] { across.Y, across.X });

            Orienter down = OrienterFactory.getOrienter(true, 3, 5);
            down.SetRowCol(2, 7);
            // Down, the counts swap to 5 x 3, and SetRowCol(2, 7) reads back as Row 7, Col 2 with
            // Y 7 and X 2; SetXY(4, 9) then gives Y 4 and X 9.
            Assert.Equal(new[] { 5, 3, 7, 2, 7, 2 }, new[] { down.RowCount, down.ColCount, down.Row, down.Col, down.Y, down.X });
            down.SetXY(4, 9);
            Assert.Equal(new[] { 4, 9 }, new[] { down.Y, down.X });
        }

        [Fact]
        public void NameListsFollowTheOrderOfTheirEnums()
        {
            // Each item's type must equal its index, so the list can be indexed by the enum value
            // cast to int.
            Assert.Equal(Enumerable.Range(0, Enum.GetValues(typeof(HeaderTypeItem.HeaderType)).Length),
                HeaderTypeItem.headerTypeItems.Select(item => (int)item.type));
            Assert.Equal("Combined", HeaderTypeItem.headerTypeItems[(int)HeaderTypeItem.HeaderType.Combined].ToString());
            // The name array needs one entry per enum value for the same indexing to work.
            Assert.Equal(Enum.GetValues(typeof(UnitPlacement.UnitPlacementType)).Length, UnitPlacement.unitPlacementTypeNames.Length);
            Assert.Equal("Combined with header", UnitPlacement.unitPlacementTypeNames[(int)UnitPlacement.UnitPlacementType.InHeader]);
        }
    }
}
