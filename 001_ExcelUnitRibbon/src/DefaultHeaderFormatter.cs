using System;

namespace ExcelUnitRibbon
{
    /// <summary>
    /// Writes each element that is present in the order of HeaderFormatterElementType, with one
    /// space between two elements.
    /// </summary>
    class DefaultHeaderFormatter : HeaderFormatter
    {
        public DefaultHeaderFormatter(bool asFormula) : base(asFormula)
        {
        }

        protected override void format(FormulaWriter writer)
        {
            bool first = true;
            foreach (HeaderFormatterElementType elementType in Enum.GetValues(typeof(HeaderFormatterElementType)))
            {
                if (!hasElement(elementType)) continue;
                if (first) first = false;
                else writer.add(' ');
                addElement(writer, elementType);
            }
        }
    }
}
