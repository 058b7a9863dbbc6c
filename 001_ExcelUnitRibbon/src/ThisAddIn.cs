using Excel = Microsoft.Office.Interop.Excel;

namespace ExcelUnitRibbon
{
    /// <summary>
    /// The add-in's start: the host hands it its Excel Application.
    /// </summary>
    class ThisAddIn
    {
        internal Excel.Application Application;

        internal ThisAddIn(Excel.Application application)
        {
            Application = application;
            Globals.ThisAddIn = this;
        }
    }

    static class Globals
    {
        internal static ThisAddIn ThisAddIn;
    }
}
