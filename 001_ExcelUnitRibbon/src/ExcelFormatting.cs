/*
 * Bridges .NET code and the running Excel instance: it reads Excel's decimal, list and
 * array-constant separators into static fields, writes doubles and double arrays as text in that
 * notation, and turns formula text back into doubles through Application.Evaluate. init() fills
 * the shared static fields on first use, and every formatting entry point calls it first. The
 * evaluate methods map Excel error codes to exceptions and send COM range results through the
 * workbook macro internal_capeValueFromRange before converting. The rest lets a hidden form prompt
 * the user for a range, and reads Excel's local name for the Transpose function.
 */
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

namespace ExcelUnitRibbon
{
    class ExcelFormatting
    {
        /// <summary>
        /// Built on the first init() call. Being non-null is the only sign that the separator
        /// fields below have been filled.
        /// </summary>
        private static System.Globalization.NumberFormatInfo fmt;
        private static String decimalSeparator;
        /// <summary>
        /// Delimiters of an Excel array constant, read from Application.International so that
        /// generated text matches the user's Excel settings.
        /// </summary>
        private static String leftBrace, rightBrace;
        private static String elSeparator;
        private static String listSeparator;
        /// <summary>
        /// Indices passed to Application.International to read the separators stored in the fields
        /// above.
        /// </summary>
        private const int xlLeftBrace = 12, xlRightBrace = 13, xlColumnSeparator = 14, xlListSeparator = 5;


        /// <summary>
        /// Native user32 call that raises the given window handle to the top of the Z order.
        /// PickRange uses it on Excel's active window.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        static extern bool BringWindowToTop(IntPtr hWnd);

        /// <summary>
        /// Returns Excel's list separator after making sure init() has read it.
        /// </summary>
        internal static String ListSeparator()
        {
            init();
            return listSeparator;
        }


        /// <summary>
        /// Reads the settings from Excel only while fmt is null, so they are captured once and
        /// reused by every later call in the process.
        /// </summary>
        private static void init()
        {
            if (fmt == null)
            {
                fmt = new System.Globalization.NumberFormatInfo();
                // When Excel follows the system separators, the decimal mark comes from the
                // thread's current culture. Otherwise it comes from Excel's own DecimalSeparator
                // setting.
                if (Globals.ThisAddIn.Application.UseSystemSeparators)
                {
                    decimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                }
                else
                {
                    decimalSeparator = Globals.ThisAddIn.Application.DecimalSeparator;
                }
                // The same four International indices are read every time, so braces and
                // separators always come from Excel rather than from the .NET culture.
                leftBrace = Globals.ThisAddIn.Application.International[xlLeftBrace];
                rightBrace = Globals.ThisAddIn.Application.International[xlRightBrace];
                elSeparator = Globals.ThisAddIn.Application.International[xlColumnSeparator];
                listSeparator = Globals.ThisAddIn.Application.International[xlListSeparator];

                // Group separator, group sizes and negative pattern 1 (a leading minus sign) only
                // take effect with the "N" format. They make such output ungrouped, with Excel's
                // decimal mark.
                fmt.NumberDecimalSeparator = decimalSeparator;
                fmt.NumberGroupSeparator = String.Empty;
                fmt.NumberDecimalDigits = 20;
                fmt.NumberNegativePattern = 1;
                fmt.NumberGroupSizes = new int[0];
            }
        }
        /// <summary>
        /// Gives callers the shared NumberFormatInfo, built on first access. Callers receive the
        /// cached instance itself.
        /// </summary>
        internal static  System.Globalization.NumberFormatInfo format
        {
            get
            {
                init();
                return fmt;
            }
        }

        /// <summary>
        /// Formats one double using fmt, so the decimal mark is Excel's. iDec and iRight find the
        /// decimal separator and the exponent marker 'e'.
        /// </summary>
        internal static String FormatDouble(double d)
        {
            init();
            // ToString(IFormatProvider) uses the general format, so only fmt's decimal separator
            // and sign symbols affect this text.
            String r = d.ToString(fmt);

            // iRight marks the end of the mantissa. It is the position of 'e' for exponent output,
            // or the string length otherwise.
            int iDec = r.IndexOf(decimalSeparator), iRight = r.IndexOf('e');
            if (iRight == -1) iRight = r.Length;
            if (iDec >= 0)
            {
                bool bRemoved = false;
                while (iRight > iDec &&
                    r[iRight-1]=='0')
                {
                    iRight--;
                    r.Remove(iRight);
                    bRemoved = true;
                }
                if (bRemoved && iRight == iDec) r.Remove(iDec);
            }
            return r;
        }

        /// <summary>
        /// Builds an array constant from the values. For {1.5, 2} with a '.' decimal mark the text
        /// is leftBrace, "1.5", elSeparator, "2", rightBrace. An empty array gives just the two
        /// braces.
        /// </summary>
        internal static String FormatDoubleArray(double[] xVal)
        {
            init();
            System.Text.StringBuilder sb = new StringBuilder();
            sb.Append(leftBrace);
            bool first = true;
            foreach (double x in xVal)
            {
                // The separator goes before every element except the first, so none appears at
                // either end.
                if (first) first = false;
                else sb.Append(elSeparator);
                sb.Append(FormatDouble(x));
            }
            sb.Append(rightBrace);
            return sb.ToString();
        }
        /// <summary>
        /// Turns an integer code returned by Evaluate or Run into an exception. Known Excel error
        /// codes become an Exception whose message is the matching error text.
        /// </summary>
        internal static void ThrowExceptionForInt(int scode)
        {
            //see http://support.microsoft.com/kb/299939

            String s;
            switch (scode)
            {
                case unchecked((int)0x800A07D0): s = "#NULL!"; break;
                case unchecked((int)0x800A07D7): s = "#DIV/0!"; break;
                case unchecked((int)0x800A07DF): s = "#VALUE!"; break;
                case unchecked((int)0x800A07E7): s = "#REF!"; break;
                case unchecked((int)0x800A07ED): s = "#NAME?"; break;
                case unchecked((int)0x800A07F4): s = "#NUM!"; break;
                case unchecked((int)0x800A07FA): s = "#N/A"; break;
                // Other codes go to Marshal.ThrowExceptionForHR, which throws for failure
                // HRESULTs. When it returns, the throw below still raises an Exception with a null
                // message, so this method always throws.
                default:
                    s = null;
                    Marshal.ThrowExceptionForHR(scode);
                    break;
            }
            throw new Exception(s);
        }

        /// <summary>
        /// Evaluates formulaText in Excel and returns the result as one double. Error codes and
        /// failed conversions surface as exceptions with short user-facing messages.
        /// </summary>
        internal static double EvaluateDouble(String formulaText)
        {
            // Null or empty text is rejected before Excel is called.
            if (string.IsNullOrEmpty(formulaText))
            {
                throw new Exception("No value specified");
            }

            // Evaluate runs the text as an Excel formula or reference in the application's current
            // context.
            object o = Globals.ThisAddIn.Application.Evaluate(formulaText);

            // An int result here is an Excel error value, so it is turned into an exception.
            if (o is int)
            {
                ThrowExceptionForInt((int)o);
            }

            // A COM object here is typically a range reference; the workbook macro is asked to
            // turn it into a value. If the macro call fails, the exception is swallowed and the
            // original object, released all the same, is left to the conversion below.
            if (Marshal.IsComObject(o))
            {
                object o1 = o;
                try
                {
                    o = Globals.ThisAddIn.Application.Run("internal_capeValueFromRange", o);
                }
                catch (System.Exception ) 
                { }
                // The original COM object is released only after Run has returned or failed,
                // because Run still needs it as its argument.
                Marshal.ReleaseComObject(o1);

                if (o is int)
                { 
                    ThrowExceptionForInt((int)o);
                }
            }

            // The unboxing cast succeeds only for a boxed double. A string, bool or array result
            // falls into the catch.
            try
            {
                return (double)o;
            }
            catch (System.Exception )
            {
                try
                {
                    // As a fallback the text is evaluated again as a one-element array, so a
                    // single-cell range or a one-element array constant still yields its value.
                    return EvaluateDoubleArray(formulaText,1)[0];
                }
                catch
                {
                    throw new Exception("Value must be real number");
                }
            }
        }
        /// <summary>
        /// Evaluates formulaText and returns exactly nExpected doubles. It accepts a single row or
        /// single column in 2-D form, or a 1-D array, and reads each one from its own lower bounds.
        /// </summary>
        internal static double [] EvaluateDoubleArray(String formulaText, int nExpected)
        {
            if (string.IsNullOrEmpty(formulaText))
            {
                throw new Exception("No value specified");
            }
            // Evaluation, error-code mapping and range-to-value conversion follow the same steps
            // as in EvaluateDouble.
            object o = Globals.ThisAddIn.Application.Evaluate(formulaText);
            if (o is int)
            {
                ThrowExceptionForInt((int)o);
            }
            if (Marshal.IsComObject(o))
            {
                object oOld = o;
                try
                {
                    o = Globals.ThisAddIn.Application.Run("internal_capeValueFromRange", o);
                }
                catch (Exception)
                { }
                Marshal.ReleaseComObject(oOld);
                if (o is int)
                {
                    ThrowExceptionForInt((int)o);
                }
            }
            double[] r;
            // Object arrays are checked before the general System.Array branch, so COM range
            // values, which usually arrive as object[,], take this typed path.
            if (o is object[,])
            {
                object[,] o2 = (object[,])o;
                int iRow = o2.GetLowerBound(0);
                int iCol = o2.GetLowerBound(1);
                // Lengths come from the bounds because Excel arrays are often 1-based. Bounds
                // [1..1, 1..3] give len0 = 1 and len1 = 3, a single row of three.
                int len0 = o2.GetUpperBound(0) - iRow + 1;
                int len1 = o2.GetUpperBound(1) - iCol + 1;

                r = new double[nExpected];
                // A one-row shape is read along columns. A one-column shape is read along rows.
                // Any other shape is rejected, including 2x2.
                if (len0 == 1)
                {
                    if (len1 != nExpected)
                    {
                        throw new Exception("Unexpected number of values");
                    }
                    for (int i = 0; i < nExpected; i++)
                    {
                        try
                        {
                            // A cell holding text, a boolean or nothing fails the double unboxing
                            // and is reported as a non-real element.
                            r[i] = (double)o2[iRow, i + iCol];
                        }
                        catch
                        {
                            throw new Exception("Array contains non-real elements");
                        }
                    }
                }
                else if (len1 == 1)
                {
                    if (len0 != nExpected)
                    {
                        throw new Exception("Unexpected number of values");
                    }

                    for (int i = 0; i < nExpected; i++)
                    {
                        try
                        {
                            r[i] = (double)o2[i + iRow, iCol];
                        }
                        catch
                        {
                            throw new Exception("Array contains non-real elements");
                        }
                    }
                }
                else
                {
                    throw new Exception("Value must be real array");
                }
            }
            else if (o is Object[])
            {
                object[] o2 = (object[])o;
                // The loop index is offset by iLow so that non-zero-based arrays are read from
                // their first element.
                int iLow = o2.GetLowerBound(0);
                if (o2.GetUpperBound(0) - iLow + 1 != nExpected)
                {
                    throw new Exception("Unexpected number of values");
                }
                r = new double[nExpected];
                for (int i = 0; i < nExpected; i++)
                {
                    try
                    {
                        r[i] = (double)o2[iLow + i];
                    }
                    catch
                    {
                        throw new Exception("Array contains non-real elements");
                    }
                }
            }
            else if (o is double[])
            {
                // An already-typed double[] needs no per-element cast, only the length check.
                double[] o2 = (double[])o;
                int iLow = o2.GetLowerBound(0);

                if (o2.GetUpperBound(0) - iLow + 1 != nExpected)
                {
                    throw new Exception("Unexpected number of values");
                }

                r = new double[nExpected];
                for (int i = 0; i < nExpected; i++)
                {
                    r[i] = o2[iLow + i];
                }
            }
            else if (o is System.Array)
            {
                // Any other array is read through GetValue, which handles any element type and any
                // lower bounds.
                System.Array o2 = (System.Array)o;
                r = new double[nExpected];
                int iLow0 = o2.GetLowerBound(0);
                int len0 = o2.GetUpperBound(0) - iLow0 + 1;
                // Rank 2 arrays follow the same row-or-column rule as object[,]. The index array
                // fixes one dimension at its lower bound and walks the other.
                if (o2.Rank == 2)
                {
                    int iLow1 = o2.GetLowerBound(1);
                    int len1 = o2.GetUpperBound(1) - iLow1 + 1;
                    int[] index = new int[2];
                    if (len0 == 1)
                    {
                        if (len1!=nExpected)
                        {
                            throw new Exception("Unexpected number of values");
                        }
                        index[0] = iLow0;
                        for (int i = 0; i < nExpected; i++)
                        {
                            try
                            {
                                index[1] = i + iLow1;
                                r[i] = (double)o2.GetValue(index);
                            }
                            catch
                            {
                                throw new Exception("Array contains non-real elements");
                            }
                        }
                    }
                    else if (len1 == 1)
                    {
                        if (len0 != nExpected)
                        {
                            throw new Exception("Unexpected number of values");
                        }
                        index[1] = iLow1;
                        for (int i = 0; i < nExpected; i++)
                        {
                            try
                            {
                                index[0] = i + iLow0;
                                r[i] = (double)o2.GetValue(index);
                            }
                            catch
                            {
                                throw new Exception("Array contains non-real elements");
                            }
                        }
                    }
                    else
                    {
                        throw new Exception("Value must be real array");
                    }
                }
                else
                {
                    // Arrays of any rank other than 2 are treated as one-dimensional and read with
                    // a single index.
                    if (len0 != nExpected)
                    {
                        throw new Exception("Unexpected number of values");
                    }

                    for (int i = 0; i < nExpected; i++)
                    {
                        try
                        {
                            r[i] = (double)o2.GetValue(i + iLow0);
                        }
                        catch
                        {
                            throw new Exception("Array contains non-real elements");
                        }
                    }
                }

            }
            else if (o is double[,])
            {
                double[,] o2 = (double[,])o;
                int iRow = o2.GetLowerBound(0);
                int iCol = o2.GetLowerBound(1);
                int len0 = o2.GetUpperBound(0) - iRow + 1;
                int len1 = o2.GetUpperBound(1) - iCol + 1;

                r = new double[nExpected];
                if (len0 == 1)
                {
                    if (len1 != nExpected)
                    {
                        throw new Exception("Unexpected number of values");
                    }
                    for (int i = 0; i < nExpected; i++)
                    {
                        r[i] = o2[iRow, i + iCol];
                    }
                }
                else if (len1 == 1)
                {
                    if (len0 != nExpected)
                    {
                        throw new Exception("Unexpected number of values");
                    }

                    for (int i = 0; i < nExpected; i++)
                    {
                        r[i] = o2[i + iRow, iCol];
                    }
                }
                else
                {
                    throw new Exception("Value must be real array");
                }

            }
            else
            {
                // Scalars and other non-array results are rejected, so a plain number never
                // satisfies this method.
                throw new Exception("Value must be real array");
            }

            return r;
        }

        /// <summary>
        /// Hides the calling form and shows Excel's InputBox so the user can pick a range. It
        /// returns the chosen reference without a leading '=', or defaultText on cancel or failure,
        /// and never returns null.
        /// </summary>
        internal static String PickRange(Form src, String description,String defaultText)
        {
            // The form is hidden while the user picks cells in the worksheet and shown again at
            // the end, even when the prompt fails.
            src.Visible = false;
            String r = defaultText;
            Window w = null;
            try
            {
                // Bringing Excel's window forward is best effort. Failures are ignored, and the
                // window COM object is released straight away.
                w = Globals.ThisAddIn.Application.ActiveWindow;
                BringWindowToTop(new IntPtr(w.Hwnd));
            }
            catch
            { }

            if (w!=null) Marshal.ReleaseComObject(w);

            try
            {
                String prompt = "Select a range that contains "+description,
                    title = "Pick "+description;
                // A non-empty default is prefilled as a formula. "Sheet1!A1:A3" becomes
                // "=Sheet1!A1:A3".
                String defVal=(String.IsNullOrEmpty(defaultText)?
                    (""):("="+defaultText));


                // Type 0 makes InputBox return the entry as formula text.
                Object o = Globals.ThisAddIn.Application.InputBox(
                    prompt,
                     title,
                     defVal, Type.Missing, Type.Missing, Type.Missing, Type.Missing, 0);

                // InputBox returns false on cancel, and r then keeps defaultText.
                if (!(o is bool && !(bool)o))
                {
                    r = (String)o;
                    try
                    {
                        // The text is converted from R1C1 to A1 reference style. If the conversion
                        // throws, the unconverted text is kept.
                        r=(String)Globals.ThisAddIn.Application.ConvertFormula(r, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlR1C1,
                            Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1,
                            Type.Missing, Type.Missing);
                    }
                    catch (Exception)
                    { }
                    if (r.StartsWith("="))
                    {
                        r = r.Substring(1);
                    }
                    
                }
            }
            catch (Exception)
            {

            }


            src.Visible = true;
            // r can be null only when defaultText was null and the user cancelled, so callers
            // always get a string.
            return r==null ? "" : r;
        }


        private static Object thisLock = new Object();

        /// <summary>
        /// Cached local name of Excel's TRANSPOSE function. It stays null until transpose() first
        /// runs and is guarded by thisLock.
        /// </summary>
        private static String strTranspose = null;

        /// <summary>
        /// Returns the name of TRANSPOSE as it is written in local formulas. It finds the name once
        /// by writing an English formula into a temporary sheet and reading back its local form.
        /// </summary>
        public static String transpose()
        {
            if (strTranspose == null)
            {
                lock (thisLock)
                {
                    if (strTranspose == null)
                    {
                        // The English name is stored first, so it stays as the result when the
                        // probe below fails, for example with no active workbook.
                        strTranspose = "Transpose";

                        dynamic oTempBook = null, oTempSheets = null, oTempSheet = null, oTempCell = null;

                        try
                        {
                            bool alertsOld = Globals.ThisAddIn.Application.DisplayAlerts;
                            try
                            {
                                // Alerts are turned off so that deleting the temporary sheet
                                // raises no confirmation prompt. The old setting is restored in
                                // the finally block.
                                Globals.ThisAddIn.Application.DisplayAlerts = false;
                                oTempBook = Globals.ThisAddIn.Application.ActiveWorkbook;
                                oTempSheets = oTempBook.Sheets;
                                oTempSheet = oTempSheets.Add();
                                oTempCell = oTempSheet.Cells[1, 1];
                                oTempCell.Formula = "=Transpose(1)";
                                // FormulaLocal gives the same formula in the user's language and
                                // separators.
                                String s = oTempCell.FormulaLocal;
                                oTempSheet.Delete();
                                // The shape check makes sure the text is "=" + name + "(1)". For
                                // "=ABC(1)" (length 7), Substring(1, 3) keeps "ABC".
                                if (s.StartsWith("=") && s.EndsWith("(1)"))
                                {
                                    strTranspose = s.Substring(1, s.Length - 4);
                                }
                            }
                            catch (Exception)
                            { }
                            finally
                            {
                                Globals.ThisAddIn.Application.DisplayAlerts = alertsOld;
                            }
                        }
                        finally
                        {
                            // Every COM object obtained during the probe is released, whether or
                            // not the probe succeeded.
                            if (oTempBook != null) Marshal.ReleaseComObject(oTempBook);
                            if (oTempSheets != null) Marshal.ReleaseComObject(oTempSheets);
                            if (oTempSheet != null) Marshal.ReleaseComObject(oTempSheet);
                            if (oTempCell != null) Marshal.ReleaseComObject(oTempCell);
                        }

                    }
                }
            }
            return strTranspose;
        }
    }
}
