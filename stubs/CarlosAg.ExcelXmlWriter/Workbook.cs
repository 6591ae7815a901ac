// Stand-in for CarlosAg.ExcelXmlWriter, a third-party library NuGet does not serve.
// Only the members DBManager.import_file calls: Workbook New/Load, Worksheets[0].Table.Rows
// (Count, enumeration) and WorksheetRow.Cells[i].Data.Text. Load parses a real Excel 2003
// XML (SpreadsheetML) file.
using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace CarlosAg.ExcelXmlWriter
{
    public class Workbook
    {
        const string Ss = "urn:schemas-microsoft-com:office:spreadsheet";
        public List<Worksheet> Worksheets { get; } = new List<Worksheet>();

        public void Load(string filename)
        {
            var doc = new XmlDocument();
            doc.Load(filename);
            var ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("ss", Ss);
            Worksheets.Clear();
            foreach (XmlElement sheet in doc.SelectNodes("/ss:Workbook/ss:Worksheet", ns))
            {
                var ws = new Worksheet();
                foreach (XmlElement row in sheet.SelectNodes("ss:Table/ss:Row", ns))
                {
                    var r = new WorksheetRow();
                    foreach (XmlElement cell in row.SelectNodes("ss:Cell", ns))
                    {
                        // ss:Index is 1-based and skips empty cells before it
                        string index = cell.GetAttribute("Index", Ss);
                        if (index != "")
                            while (r.Cells.Count < int.Parse(index) - 1) r.Cells.Add(new WorksheetCell());
                        var data = cell.SelectSingleNode("ss:Data", ns);
                        // Only the text of ss:Data is kept: the cell's ss:Type is read past,
                        // unlike the library's WorksheetData, which also records the data type. A
                        // cell with no Data element gets empty text, while padding cells added for
                        // ss:Index keep a null Text.
                        r.Cells.Add(new WorksheetCell { Data = { Text = data == null ? "" : data.InnerText } });
                    }
                    ws.Table.Rows.Add(r);
                }
                Worksheets.Add(ws);
            }
        }
    }

    public class Worksheet
    {
        public WorksheetTable Table { get; } = new WorksheetTable();
    }

    public class WorksheetTable
    {
        public WorksheetRowCollection Rows { get; } = new WorksheetRowCollection();
    }

    public class WorksheetRowCollection : IEnumerable
    {
        readonly List<WorksheetRow> rows = new List<WorksheetRow>();
        public int Count => rows.Count;
        public void Add(WorksheetRow row) => rows.Add(row);
        public IEnumerator GetEnumerator() => rows.GetEnumerator();
    }

    public class WorksheetRow
    {
        public WorksheetCellCollection Cells { get; } = new WorksheetCellCollection();
    }

    public class WorksheetCellCollection
    {
        readonly List<WorksheetCell> cells = new List<WorksheetCell>();
        public int Count => cells.Count;
        public void Add(WorksheetCell cell) => cells.Add(cell);
        // an index past the row's last cell raises, as a list does
        public WorksheetCell Item(int index) => cells[index];
    }

    public class WorksheetCell
    {
        public WorksheetData Data { get; } = new WorksheetData();
    }

    public class WorksheetData
    {
        public string Text { get; set; }
    }
}
