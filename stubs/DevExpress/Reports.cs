// Stand-in for DevExpress XtraReports: a plain report renderer, not the real product.
// Layout (XML): <Report><Parameters><Parameter Name="Fecha"/></Parameters>
//               <Fields><Field Name="Nombre"/></Fields></Report>
// CreateDocument lays out one row per parameter (name, value), a header row with the field names
// and one row per data item (a list of objects or a DataTable) with the named fields.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ClosedXML.Excel;
using DevExpress.XtraReports.Parameters;
using NPOI.HSSF.UserModel;
using iTextSharp.text.pdf;

namespace DevExpress.XtraReports.Parameters
{
    public class Parameter
    {
        public string Name { get; set; }
        public object Value { get; set; }
        public bool Visible { get; set; } = true;
    }
}

namespace DevExpress.XtraReports.UI
{
    public class XtraReport : IDisposable
    {
        readonly List<string> fields = new List<string>();
        /// <summary>
        /// Stays empty until CreateDocument runs, so an export before that writes nothing but a
        /// single blank page for PDF in this stub, unlike DevExpress, whose export methods create
        /// the document themselves when it has not been built.
        /// </summary>
        List<string[]> document = new List<string[]>();

        public Collection<Parameter> Parameters { get; } = new Collection<Parameter>();
        public object DataSource { get; set; }

        /// <summary>Reads the layout from the start of the stream, wherever the stream stands.</summary>
        public static XtraReport FromStream(Stream stream, bool loadState)
        {
            stream.Position = 0;
            // Reads only Parameter and Field names from a plain XML layout and ignores loadState,
            // unlike DevExpress, which restores a whole saved report layout from the stream.
            var layout = XDocument.Load(stream).Root;
            var report = new XtraReport();
            foreach (var p in layout.Elements("Parameters").Elements("Parameter"))
                report.Parameters.Add(new Parameter { Name = (string)p.Attribute("Name") });
            report.fields.AddRange(layout.Elements("Fields").Elements("Field").Select(f => (string)f.Attribute("Name")));
            return report;
        }

        public void CreateDocument()
        {
            document = Parameters.Select(p => new[] { p.Name, Convert.ToString(p.Value) }).ToList();
            document.Add(fields.ToArray());
            foreach (var item in Items())
                document.Add(fields.Select(f => Convert.ToString(Value(item, f))).ToArray());
        }

        IEnumerable<object> Items()
        {
            if (DataSource is DataTable table) return table.Rows.Cast<object>();
            return (DataSource as IEnumerable)?.Cast<object>() ?? Enumerable.Empty<object>();
        }

        static object Value(object item, string field)
        {
            if (item is DataRow row) return row.Table.Columns.Contains(field) ? row[field] : null;
            return item.GetType().GetProperty(field)?.GetValue(item);
        }

        public void ExportToPdf(string path) => File.WriteAllBytes(path, Pdf());

        public void ExportToPdf(Stream stream)
        {
            var bytes = Pdf();
            stream.Write(bytes, 0, bytes.Length);
        }

        byte[] Pdf()
        {
            const int linesPerPage = 50;
            using var output = new MemoryStream();
            var pdf = new iTextSharp.text.Document(iTextSharp.text.PageSize.A4);
            var writer = PdfWriter.GetInstance(pdf, output);
            pdf.Open();
            var font = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED);
            for (int first = 0; first == 0 || first < document.Count; first += linesPerPage)
            {
                pdf.NewPage();
                var page = writer.DirectContent;
                float y = pdf.PageSize.Height - 40;
                page.BeginText();
                page.SetFontAndSize(font, 10);
                foreach (var line in document.Skip(first).Take(linesPerPage))
                {
                    page.SetTextMatrix(40, y);
                    page.ShowText(string.Join("  ", line));
                    y -= 15;
                }
                page.EndText();
            }
            pdf.Close();
            return output.ToArray();
        }

        public void ExportToXlsx(string path)
        {
            using var book = new XLWorkbook();
            var sheet = book.AddWorksheet("Report");
            for (int r = 0; r < document.Count; r++)
                for (int c = 0; c < document[r].Length; c++)
                    sheet.Cell(r + 1, c + 1).Value = document[r][c];
            book.SaveAs(path);
        }

        public void ExportToXls(string path)
        {
            var book = new HSSFWorkbook();
            var sheet = book.CreateSheet("Report");
            for (int r = 0; r < document.Count; r++)
            {
                var row = sheet.CreateRow(r);
                for (int c = 0; c < document[r].Length; c++)
                    row.CreateCell(c).SetCellValue(document[r][c]);
            }
            using var file = File.Create(path);
            book.Write(file);
        }

        public void ExportToCsv(string path) =>
            File.WriteAllLines(path, document.Select(line => string.Join(",", line.Select(Csv))));

        static string Csv(string value) =>
            value.IndexOfAny(new[] { ',', '"', '\n', '\r' }) < 0 ? value : "\"" + value.Replace("\"", "\"\"") + "\"";

        public void Dispose()
        {
            document.Clear();
            DataSource = null;
        }
    }
}
