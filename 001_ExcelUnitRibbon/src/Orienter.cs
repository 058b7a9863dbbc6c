namespace ExcelUnitLib
{
    /// <summary>
    /// Lays a table out across or down: Row and Col are the position in the table, Y and X the
    /// position on the sheet.
    /// </summary>
    interface Orienter
    {
        int Row { get; }
        int Col { get; }
        int Y { get; }
        int X { get; }
        int RowCount { get; }
        int ColCount { get; }
        void SetRowCol(int row, int col);
        void SetXY(int x, int y);
    }
}
