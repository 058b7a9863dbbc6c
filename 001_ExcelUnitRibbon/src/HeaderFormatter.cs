/*
 * Defines the parts a unit header can be built from and a base class that assembles them through a
 * FormulaWriter. Each part is either fixed text or a function call built by FormulaFormatter
 * without a leading equals sign. Parts are stored in slots indexed by element type, so adding a
 * second part of the same type replaces the first. A subclass's format method picks which slots to
 * write and in what order; ToString runs it once and caches the text.
 */
using System;
using Excel = Microsoft.Office.Interop.Excel;

namespace ExcelUnitRibbon
{
    enum HeaderFormatterElementType
    {
        Quantity,
        Dimension,
        IngameUnit,
        WantedUnit,
        Multiplication,
        Divisor,
        Offset,
        Title,
        Text2,
        HeaderStyle,
    }
    
    abstract class HeaderFormatterElement
    {
        public HeaderFormatterElementType type;
        public bool asString;

        public abstract String content
        {
            get;
        }

        protected HeaderFormatterElement(HeaderFormatterElementType type, bool asString)
        {
            this.type = type;
            this.asString = asString;
        }
    }

    class HeaderFormatterElementString : HeaderFormatterElement
    {
        private string value;

        public HeaderFormatterElementString(HeaderFormatterElementType type, string value) : base(type, true)
        {
            this.value = value;
        }

        public override string content
        {
            get
            {
                return value;
            }
        }
    }

    class HeaderFormatterElementFormula : HeaderFormatterElement
    {
        private FormulaFormatter fmt;
        private String res;

        public HeaderFormatterElementFormula(HeaderFormatterElementType type, String formulaName) : base(type, false)
        {
            fmt = new FormulaFormatter(formulaName, false);
        }

        public void addStringArg(String s)
        {
            fmt.addStringArg(s);
        }

        public void addArg(String s)
        {
            fmt.addArg(s);
        }

        public void addArg()
        {
            fmt.addArg();
        }

        public void addArg(int i)
        {
            fmt.addArg(i);
        }

        public override string content
        {
            get
            {
                // The formatter's text is cached here as well, so repeated reads of content give
                // the same string.
                if (res == null)
                {
                    res = fmt.ToString();
                }
                return res;
            }
        }
    }

    /// <summary>
    /// Abstract base class for HeaderFormatter instances.
    /// </summary>
    abstract class HeaderFormatter
    {
        FormulaWriter writer;
        String res;

        /// <summary>
        /// subclasses should implement this to create the resulting string.
        /// </summary>
        /// <param name="writer">the FormulaWriter instance to use</param>
        abstract protected void format(FormulaWriter writer);

        /// <summary>
        /// One slot per HeaderFormatterElementType value; the enum values must stay 0 to n-1 in
        /// order for the casts in add, hasElement and addElement to index correctly.
        /// </summary>
        protected HeaderFormatterElement[] elements = new HeaderFormatterElement[Enum.GetValues(typeof(HeaderFormatterElementType)).Length];

        public HeaderFormatter(bool asFormula)
        {
            writer = new FormulaWriter(asFormula);
        }

        public void add(HeaderFormatterElement element)
        {
            elements[(int)element.type] = element;
        }

        /// <summary>
        /// Returns the resulting string.
        /// </summary>
        /// <returns>the resulting string</returns>
        public override String ToString()
        {
            if (res == null)
            {
                // format writes into the single writer created in the constructor, so it may run
                // only once, which the cached res ensures.
                format(writer);
                res = writer.ToString();
            }
            return res;
        }

        protected bool hasElement(HeaderFormatterElementType elementType)
        {
            return elements[(int)elementType] != null;
        }

        protected void addElement(FormulaWriter writer, HeaderFormatterElementType elementType)
        {
            HeaderFormatterElement c = elements[(int)elementType];
            // Formula parts are wrapped in startFormula and endFormula so the writer joins them
            // with & instead of quoting them; the slot must be filled, as hasElement checks, or c
            // is null.
            if (c.asString)
            {
                writer.add(c.content);
            }
            else
            {
                writer.startFormula();
                writer.add(c.content);
                writer.endFormula();
            }
        }
    }

    class HeaderFormatterFactory
    {
        internal static HeaderFormatter GetHeaderFormatter(bool asFormula = false)
        {
            return new DefaultHeaderFormatter(asFormula);
        }
    }
}
