/*
 * Maps sheet coordinates through an Orienter that either passes row and column through unchanged
 * or swaps them, so one layout routine can write either direction. It also pairs the
 * unit-placement choices with display labels.
 */
using ExcelUnitLib;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Ribbon;
using System;
using Excel=Microsoft.Office.Interop.Excel;
using System.Windows.Forms;

namespace ExcelUnitRibbon
{
    class OrienterFactory
    {
        /// <summary>
        /// Returns the transposing implementation when vertical is true, otherwise the pass-through
        /// one. Both start at position 0,0 until a setter is called.
        /// </summary>
        public static Orienter getOrienter(Boolean vertical, int nRow, int nCol) {
            return vertical ? new VerticalOrienter(nRow, nCol) : new HorizontalOrienter(nRow, nCol) as Orienter;
        }

        /// <summary>
        /// Stores counts and positions exactly as given, so Row and Y always equal the last row
        /// set.
        /// </summary>
        private class HorizontalOrienter : Orienter
        {
            private int nRow;
            private int nCol;

            private int row;
            private int col;

            internal HorizontalOrienter(int nRow, int nCol) {
                this.nRow = nRow;
                this.nCol = nCol;
            }
            public int Row { get { return row; } }
            public int Col { get { return col; } }
            public int Y { get { return row; } }
            public int X { get { return col; } }

            public int RowCount { get { return nRow; } }
            public int ColCount { get { return nCol; } }

            public void SetRowCol(int row, int col)
            {
                this.row = row;
                this.col = col;
            }

            /// <summary>
            /// X comes first, so SetXY(4, 2) stores col 4 and row 2, the same as SetRowCol(2, 4).
            /// </summary>
            public void SetXY(int col, int row)
            {
                this.row = row;
                this.col = col;
            }
        }
        /// <summary>
        /// Swaps both the counts and each position. For example, with nRow 3 and nCol 5, RowCount
        /// is 5 and ColCount is 3, and SetRowCol(2, 4) makes Row 4 and Col 2.
        /// </summary>
        private class VerticalOrienter : Orienter
        {
            private int nRow;
            private int nCol;
            private int row;
            private int col;

            internal VerticalOrienter(int nRow, int nCol) {
                this.nRow = nCol;
                this.nCol = nRow;
            }

            public int Row { get { return row; } }
            public int Col { get { return col; } }
            public int Y { get { return row; } }
            public int X { get { return col; } }

            public int RowCount { get { return nRow; } }
            public int ColCount { get { return nCol; } }

            public void SetRowCol(int row, int col)
            {
                this.row = col;
                this.col = row;
            }

            public void SetXY(int col, int row)
            {
                this.row = col;
                this.col = row;
            }
        }
    }

    class UnitPlacement
    {
        internal enum UnitPlacementType { NoUnit, AfterValue, InHeader, AfterHeader };

        /// <summary>
        /// The labels follow the enum's declaration order, so an enum value cast to int indexes its
        /// label. Reordering one requires reordering the other.
        /// </summary>
        public static string[] unitPlacementTypeNames = { 
         "No unit",         // NoUnit
         "After value",     // AfterValue
         "Combined with header", //InHeader
         "After header",    // AfterHeader
        };
    }



}
