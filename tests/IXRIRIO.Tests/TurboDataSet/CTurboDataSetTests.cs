/*
 * Tests the table store: reading XML into tables, saving and reading it back, a binary round trip,
 * and editing rows, columns, sort order and table names. Tables are found by name through the data
 * set, and items are addressed by column index, then row index.
 */
using System.IO;
using IXRIRIO.TurboDataSet;
using Xunit;

namespace IXRIRIO.Tests.TurboDataSet
{
    public class CTurboDataSetTests
    {
        [Fact]
        public void ReadXmlUnitesColumnsSortsByIdAndSavesAgain()
        {
            string xml = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n<Lang>\r\n"
                + "<Strings><ID>b</ID><eng>B &amp; C</eng></Strings>\r\n"
                + "<Strings><ID>a</ID><deu>A</deu></Strings>\r\n"
                + "<Other><X>1</X></Other>\r\n</Lang>";
            CTurboDataSet ds = new CTurboDataSet();
            // Each element kind under the root becomes a table. The Strings columns are the union
            // of child names in order of first appearance (ID, eng, deu), and a row without a
            // column gets an empty string there.
            ds.readXml(new StringReader(xml));

            Assert.Equal("Lang", ds.name);
            Assert.Equal(2, ds.getTableCount());
            CTurboDataTable t = ds.getTable("Strings");
            Assert.Equal(3, t.getColumnCount());
            // Row a comes first although it is second in the XML, because rows are sorted by ID.
            // The entity in B &amp; C is decoded.
            Assert.Equal(new[] { "a", "", "A" }, t.getRow(0));
            Assert.Equal(new[] { "b", "B & C", "" }, t.getRow(1));

            StringWriter sw = new StringWriter();
            ds.saveXml(sw);
            CTurboDataSet again = new CTurboDataSet();
            again.readXml(new StringReader(sw.ToString()));
            // Index 1 is the eng column, which shows that the column order survives save and read.
            Assert.Equal("B & C", again.getTable("Strings").findRow("ID", "b")[1]);
            Assert.Equal("1", again.getTable("Other").getItem(0, 0));

            // a private-use character is written as _xE000_ and read back
            ds.getTable("Other").addColumn("\uE000");
            // setItem takes the column first: column 1 is the new column and row 0 is the only
            // row.
            ds.getTable("Other").setItem(1, 0, "2");
            sw = new StringWriter();
            ds.saveXml(sw);
            Assert.Contains("_xE000_", sw.ToString());
            again.readXml(new StringReader(sw.ToString()));
            Assert.Equal("2", again.getTable("Other").findRow("\uE000", "2")[1]);
        }

        [Fact]
        public void BinaryRoundTripDelayLoadsLargeTables()
        {
            CTurboDataSet ds = new CTurboDataSet("set");
            CTurboDataTable big = new CTurboDataTable("big");
            big.addColumn("ID");
            big.addColumn("Text");
            for (int i = 0; i < 1000; ++i)
                big.addRow(new[] { i.ToString(), "row text " + i });
            // The asserts on the read table show that writeBinary stores the sort column and
            // numericSort, and readBinary restores them.
            big.numericSort = true;
            big.sort(0);
            ds.addTable(big);
            CTurboDataTable small = new CTurboDataTable("small");
            small.addColumn("A");
            small.addRow(new[] { "x" });
            ds.addTable(small);

            MemoryStream ms = new MemoryStream();
            ds.writeBinary(ms);
            CTurboDataSet read = new CTurboDataSet();
            read.readBinary(new MemoryStream(ms.ToArray()));

            Assert.Equal("set", read.name);
            CTurboDataTable t = read.getTable("big");
            Assert.Equal(1000, t.getRowCount());
            Assert.Equal("row text 999", t.getItem(1, 999));
            Assert.Equal(0, t.sortIndex);
            Assert.True(t.numericSort);
            Assert.Equal("x", read.getTable("small").getItem(0, 0));
            // A short buffer that is not a written data set raises FileLoadException.
            Assert.Throws<FileLoadException>(() => new CTurboDataSet().readBinary(new MemoryStream(new byte[8])));
        }

        [Fact]
        public void TablesAndRowsAreEdited()
        {
            CTurboDataSet ds = new CTurboDataSet("s");
            CTurboDataTable t = new CTurboDataTable("t");
            ds.addTable(t);
            t.addColumn("N");
            t.addRow(new[] { "10" });
            t.addRow(new[] { "9" });
            t.insertRow(0, new[] { "100" });
            t.addColumn("M");
            // Adding a column after rows exist pads each row with an empty string. insertRow at 0
            // placed 100 first.
            Assert.Equal(new[] { "100", "" }, t.getRow(0));

            t.sort(0);
            // A text sort compares strings, so 100 comes before 9. With numericSort the values
            // order as numbers.
            Assert.Equal(new[] { "10", "100", "9" }, new[] { t.getItem(0, 0), t.getItem(0, 1), t.getItem(0, 2) });
            t.numericSort = true;
            t.sort(0);
            Assert.Equal(new[] { "9", "10", "100" }, new[] { t.getItem(0, 0), t.getItem(0, 1), t.getItem(0, 2) });

            // After the numeric sort, row 0 holds 9. Deleting it leaves 10 and 100, so row 0 is
            // then 10.
            t.deleteRow(0);
            Assert.Null(t.findRow("N", "9"));
            t.setItem(1, 0, "m");
            Assert.Equal("m", t.findRow("N", "10")[1]);

            // Renaming through the data set updates the name lookup, so the old name no longer
            // finds the table.
            ds.changeTableName(t, "renamed");
            Assert.Same(t, ds.getTable("renamed"));
            Assert.Null(ds.getTable("t"));
            ds.removeTable("renamed");
            Assert.Equal(0, ds.getTableCount());
            // Removing a name that is not present throws ArgumentException.
            Assert.Throws<System.ArgumentException>(() => ds.removeTable("renamed"));
        }
    }
}
