using System.IO;
using System.Data;
using System.Web;

namespace BrinoTor
{
    /// <summary>
    /// Static helpers around DataSet.WriteXml in its default mode, so the output holds table data
    /// without an inline schema. The file variant overwrites any existing file at the path and
    /// returns that same path.
    /// </summary>
    public class GeneralRoutines
    {
        /// <summary>
        /// Transforms the passed in dataset object into XML
        /// file. Returns the path to the XML file.
        /// </summary>
        /// <returns>Path to the XML file</returns>
        public static string TransformDSIntoXMLFile(DataSet ObjDataSet, ref string strPath)
        {
            // Write data to XML file
            ObjDataSet.WriteXml(strPath);
            // Return path to file name
            return strPath;
        }

        /// <summary>
        /// Returns XML output of the passed in data set
        /// as a string.
        /// </summary>
        /// <returns>XML string of the passed in data set.</returns>
        public static string TransformDSIntoXMLString(DataSet ObjDataSet)
        {
            // Create string writer
            StringWriter StrWriter = new StringWriter();
            // Write DS as XML to this object
            ObjDataSet.WriteXml(StrWriter);
            // Return as a string
            return StrWriter.ToString();
        }
    }
}
