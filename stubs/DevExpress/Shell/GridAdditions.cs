// Stand-in for small DevExpress.XtraGrid members the Grid/ part lacks (added here to unblock callers; see /tmp/dx-gaps-grid.txt).
namespace DevExpress.XtraGrid.Columns
{
    /// <summary>
    /// Holds the grid's ColumnFilterPopupMode for files that import DevExpress.XtraGrid.Columns alone. Marked as a VB module so that
    /// a file importing DevExpress.XtraEditors too still finds DevExpress.XtraEditors.ColumnFilterPopupMode without ambiguity.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class ColumnFilterPopupModes
    {
        public enum ColumnFilterPopupMode { Default, Classic, Excel }
    }
}
