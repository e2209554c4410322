// Stand-in for the ADGV package's AdvancedDataGridView (Zuby.ADGV), which no registry here serves:
// a plain DataGridView with only the members 006's forms call. Sorting by column header is the
// DataGridView's own; the package's filter menus are not rebuilt.
using System.Windows.Forms;

namespace Zuby.ADGV
{
    public class AdvancedDataGridView : DataGridView
    {
        /// <summary>Whether the column headers sort the grid (the package's filter menus are not there).</summary>
        public bool FilterAndSortEnabled { get; set; }

        /// <summary>Turns on double buffering to avoid flicker while the grid scrolls.</summary>
        public void SetDoubleBuffered()
        {
            DoubleBuffered = true;
        }

        protected override void OnColumnAdded(DataGridViewColumnEventArgs e)
        {
            base.OnColumnAdded(e);
            e.Column.SortMode = FilterAndSortEnabled ? DataGridViewColumnSortMode.Automatic : DataGridViewColumnSortMode.NotSortable;
        }

        // Mono's DataGridView raises no RowsAdded for data-bound rows (.NET's does); the forms colour rows there.
        protected override void OnDataBindingComplete(DataGridViewBindingCompleteEventArgs e)
        {
            base.OnDataBindingComplete(e);
            if (e.ListChangedType == System.ComponentModel.ListChangedType.Reset && Rows.Count > 0)
                OnRowsAdded(new DataGridViewRowsAddedEventArgs(0, Rows.Count));
        }
    }
}
