/*
 * Tests of the grid control on a 400 by 300 form, showing a table with the rows b/2, c/3 and a/1.
 * The test Grid exposes the protected handlers and also places the real cursor, so clicks, drags
 * and double clicks reach the grid as positions the grid can compute. Cell turns a column and row
 * into a point from the grid's row height and column widths. The tests hook the grid's events,
 * some of them cancelling the action first. Results are read back from the table, the selection,
 * the column widths or rendered pixels.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using IXRIRIO.MyGridControl;
using IXRIRIO.TurboDataSet;
using Xunit;

namespace IXRIRIO.Tests.MyGridControl
{
    // The grid reads the mouse from the screen (Control.MousePosition): the simulated mouse moves the
    // pointer there and then calls the grid's own mouse handlers.
    [Collection("WinForms")]
    public class CMyGridControlTests : IDisposable
    {
        private class Grid : CMyGridControl
        {
            public void Mouse(string a_strWhat, int x, int y)
            {
                Cursor.Position = PointToScreen(new Point(x, y));
                // Pumping after moving the cursor lets the new position take effect before the
                // handler runs.
                Application.DoEvents();
                MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
                switch (a_strWhat)
                {
                    case "click": OnClick(e); break;
                    case "double": OnDoubleClick(e); break;
                    case "down": OnMouseDown(e); break;
                    case "move": OnMouseMove(e); break;
                    case "up": OnMouseUp(e); break;
                }
            }
        }

        private readonly Form m_form = new Form { StartPosition = FormStartPosition.Manual, Location = new Point(0, 0), ClientSize = new Size(400, 300) };
        private readonly Grid m_grid = new Grid { Dock = DockStyle.Fill };
        private readonly CTurboDataTable m_table = new CTurboDataTable("T");

        public CMyGridControlTests()
        {
            m_table.addColumn("Name");
            m_table.addColumn("Value");
            m_table.addRow(new[] { "b", "2" });
            m_table.addRow(new[] { "c", "3" });
            m_table.addRow(new[] { "a", "1" });
            m_form.Controls.Add(m_grid);
            m_form.Show();
            // The table is set after Show, so the grid sizes its rows and columns against the
            // shown control.
            m_grid.dataTable = m_table;
            Application.DoEvents();
        }

        public void Dispose()
        {
            m_form.Dispose();
        }

        private string Column(int c)
        {
            // The column's cells in table order, joined by commas, so order checks read as
            // "b,c,a".
            return string.Join(",", Enumerable.Range(0, m_table.getRowCount()).Select(r => m_table.getItem(c, r)));
        }

        // row r's middle, in column c (-1: the left select column)
        private Point Cell(int c, int r)
        {
            // 10 pixels into the column: past the left select column and the widths of all columns
            // before c.
            int x = c < 0 ? 10 : m_grid.LeftSelectColumnWidth + m_grid.columnWidths.Take(c).Sum() + 10;
            // The header takes the first row band, so row r lies in band r + 1. With a row height
            // of 20, row 2's middle is 3 * 20 + 10 = 70, and r = -1 gives the header's middle.
            return new Point(x, (r + 1) * m_grid.RowHeight + m_grid.RowHeight / 2);
        }

        [Fact]
        public void ShowsTableRowsWithHeaderAndRowColors()
        {
            Assert.Equal(3, m_grid.getVisibleRowCount());
            Assert.Equal(new[] { 60, 60 }, m_grid.columnWidths);
            m_grid.setRowColor(1, Color.Red);
            Bitmap bmp = new Bitmap(m_grid.Width, m_grid.Height);
            m_grid.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
            Point p = Cell(1, 1);
            // Row 1 is painted red: a pixel 40 to the right and 6 above cell (1, 1)'s middle lies
            // inside that row.
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(p.X + 40, p.Y - 6).ToArgb());
        }

        [Fact]
        public void EditBoxWritesIntoTableAndFiresDataChanged()
        {
            int changed = 0, ended = 0;
            m_grid.DataChanged += (s, e) => changed++;
            m_grid.EndEdit += (s, e) => ended++;
            Point p = Cell(1, 2);
            // Clicking the value of row 2 ("a", "1") opens the grid's single edit box on that
            // cell.
            m_grid.Mouse("click", p.X, p.Y);
            TextBox box = m_grid.Controls.OfType<CMyTextBox>().Single();
            Assert.True(box.Visible);
            Assert.Equal("1", box.Text);

            box.Text = "42";
            // Closing the box commits its text to the table, raises DataChanged and raises EndEdit
            // exactly once.
            m_grid.disableTextBox();

            Assert.Equal("42", m_table.getItem(1, 2));
            Assert.True(changed > 0);
            Assert.Equal(1, ended);
            Assert.False(box.Visible);
        }

        [Fact]
        public void HeaderClickSortsUnlessSortingIsCancelled()
        {
            bool cancel = true;
            m_grid.Sorting += (s, e) => e.cancel = cancel;
            Point p = Cell(0, -1);
            m_grid.Mouse("click", p.X, p.Y);
            // The handler cancels, so the first header click leaves the order unchanged.
            Assert.Equal("b,c,a", Column(0));
            cancel = false;
            m_grid.Mouse("click", p.X, p.Y);
            Assert.Equal("a,b,c", Column(0));
        }

        [Fact]
        public void DeletesSelectedRowsUnlessBeforeDeleteRowCancels()
        {
            bool cancel = true;
            int[] deleted = null;
            m_grid.BeforeDeleteRow += (s, e) => e.cancel = cancel;
            m_grid.DeleteRow += (s, e) => deleted = e.rows;
            Point p = Cell(-1, 0);
            // A click in the left select column selects row 0; selectRow adds row 2 to the
            // selection.
            m_grid.Mouse("click", p.X, p.Y);
            m_grid.selectRow(2);
            Assert.Equal(new[] { 0, 2 }, m_grid.getSelectedRows());

            // The cancel in BeforeDeleteRow leaves all three rows.
            m_grid.deleteSelectedRows();
            Assert.Equal(3, m_table.getRowCount());
            cancel = false;
            m_grid.deleteSelectedRows();
            Assert.Equal("c", Column(0));
            // Rows 0 and 2 (b and a) go, leaving c; DeleteRow gets the indices as they were before
            // deletion, and the selection is then empty.
            Assert.Equal(new[] { 0, 2 }, deleted);
            Assert.Empty(m_grid.getSelectedRows());
        }

        [Fact]
        public void ClickBelowLastRowAddsRowUnlessBeforeAddRowCancels()
        {
            bool cancel = true;
            int added = 0;
            m_grid.BeforeAddRow += (s, e) => e.cancel = cancel;
            m_grid.RowAdd += (s, e) => added++;
            Point p = Cell(0, 3);
            // Row 3 is the empty band just below the last row; the first click is cancelled and
            // adds nothing.
            m_grid.Mouse("click", p.X, p.Y);
            Assert.Equal(3, m_table.getRowCount());
            cancel = false;
            m_grid.Mouse("click", p.X, p.Y);
            Assert.Equal(4, m_table.getRowCount());
            Assert.Equal(1, added);
            // The new row opens straight in the edit box.
            Assert.True(m_grid.Controls.OfType<CMyTextBox>().Single().Visible);
        }

        [Fact]
        public void DragsRowToAnotherPlace()
        {
            CMyGridControl.DragAndDropEventArgs args = null;
            m_grid.AllowDragAndDrop = true;
            m_grid.DragAndDropRow += (s, e) => args = e;
            Point from = Cell(-1, 0);
            Point to = Cell(-1, 2);
            m_grid.Mouse("down", from.X, from.Y);
            // The pointer ends on the last pixel of row 2's band, its lower half, so the row drops
            // after row 2.
            m_grid.Mouse("move", to.X, to.Y + m_grid.RowHeight / 2 - 1);
            m_grid.Mouse("up", to.X, to.Y + m_grid.RowHeight / 2 - 1);
            Assert.Equal("c,a,b", Column(0));
            // Target 3 is the position after the last row, so b moves to the end: c,a,b.
            Assert.Equal(new[] { 0, 3 }, new[] { args.sourceRow, args.targetRow });
        }

        [Fact]
        public void FitsColumnWidthsToTextsAndToTheScreen()
        {
            m_table.setItem(1, 0, "a rather long value in this cell");
            // With a limit of 1000 the column grows to fit the long text.
            m_grid.calcacuteFittingColumnWidth(1, 5, 1000);
            int wide = m_grid.getColumnWidth(1);
            Assert.True(wide > 150, wide.ToString());
            m_grid.calcacuteFittingColumnWidth(1, 5, 100);
            // A limit below the text's width caps the column at exactly that limit.
            Assert.Equal(100, m_grid.getColumnWidth(1));

            // double click in the upper left corner: first fill the visible width, then fit each column
            m_grid.Mouse("double", 5, 5);
            Assert.Equal(m_grid.ClientSize.Width - 4 - m_grid.LeftSelectColumnWidth, m_grid.columnWidths.Sum());
            Assert.True(m_grid.getColumnWidth(1) > m_grid.getColumnWidth(0));
            m_grid.Mouse("double", 5, 5);
            // The second double click fits each column to its text, giving column 1 the same width
            // as the earlier fit.
            Assert.Equal(wide, m_grid.getColumnWidth(1));
        }
    }
}
