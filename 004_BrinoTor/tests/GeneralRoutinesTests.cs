/*
 * Checks that GeneralRoutines turns a DataSet into XML, as a file or a string, that
 * DataSet.ReadXml reads back with the same rows and values.
 */
using System.Data;
using System.IO;
using BrinoTor;
using Xunit;

public class GeneralRoutinesTests
{
    private static DataSet TwoRows()
    {
        DataSet ds = new DataSet("Docs");
        DataTable table = ds.Tables.Add("Doc");
        table.Columns.Add("FileID", typeof(int));
        table.Columns.Add("FilePath", typeof(string));
        table.Rows.Add(1, "a.pdf");
        // The ampersand and angle brackets check that XML escaping survives the round trip.
        table.Rows.Add(2, "b & <c>.pdf");
        return ds;
    }

    private static void AssertSameRows(DataSet expected, DataSet actual)
    {
        DataTable table = actual.Tables["Doc"];
        Assert.Equal(2, table.Rows.Count);
        for (int i = 0; i < 2; i++)
        {
            // ReadXml without an inline schema types every column as string, so the expected int
            // is compared in its string form.
            Assert.Equal(expected.Tables[0].Rows[i]["FileID"].ToString(), table.Rows[i]["FileID"]);
            Assert.Equal(expected.Tables[0].Rows[i]["FilePath"], table.Rows[i]["FilePath"]);
        }
    }

    [Fact]
    public void DataSetToFileReadsBackTheSameRowsAndReturnsThePath()
    {
        string path = Path.Combine(Path.GetTempPath(), "BrinoTor" + Path.GetRandomFileName() + ".xml");
        // Writing a file there first shows the method overwrites existing content.
        File.WriteAllText(path, "an older file that is overwritten");
        string returned = GeneralRoutines.TransformDSIntoXMLFile(TwoRows(), ref path);

        Assert.Equal(path, returned);
        DataSet read = new DataSet();
        read.ReadXml(path);
        // Deleting before the asserts removes the temporary file even when a check fails.
        File.Delete(path);
        AssertSameRows(TwoRows(), read);
    }

    [Fact]
    public void DataSetToStringReadsBackTheSameRows()
    {
        string xml = GeneralRoutines.TransformDSIntoXMLString(TwoRows());

        DataSet read = new DataSet();
        read.ReadXml(new StringReader(xml));
        AssertSameRows(TwoRows(), read);
    }
}
