// Stand-in for Microsoft.Office.Interop.Excel (not the real thing): only the members TracesConso
// calls, reading and writing the real .xls through NPOI's HSSF instead of automating Excel.
using System;
using System.IO;
using System.Runtime.InteropServices;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace Microsoft.Office.Interop.Excel
{
    public class Application
    {
        public bool DisplayAlerts { get; set; } = true;

        public Workbooks Workbooks { get; } = new Workbooks();

        // Nothing to end: Open reads the file into memory and each write closes its file.
        public void Quit()
        {
        }
    }

    public class Workbooks
    {
        public Workbook Open(string Filename)
        {
            return new Workbook(Workbook.MapPath(Filename));
        }
    }

    public class Workbook
    {
        private readonly string path;
        private readonly HSSFWorkbook book;

        internal Workbook(string path)
        {
            this.path = path;
            using (var fs = File.OpenRead(path))
            {
                book = new HSSFWorkbook(fs);
            }
            Worksheets = new Sheets(book, this);
        }

        public Sheets Worksheets { get; }

        // Whether a cell was written since the workbook was opened or saved.
        internal bool Changed { get; set; }

        public void Save()
        {
            Write(path);
            Changed = false;
        }

        public void SaveCopyAs(object Filename)
        {
            Write(MapPath((string)Filename));
        }

        // As Excel: with no changes since the last open or save, nothing is saved.
        public void Close(object SaveChanges, object Filename)
        {
            // A SaveChanges that is not a bool, such as Type.Missing, closes without saving; Excel
            // would instead ask the user whether to save a changed workbook.
            if (SaveChanges is bool save && save && Changed)
            {
                Write(Filename is string name ? MapPath(name) : path);
            }
        }

        private void Write(string file)
        {
            using (var fs = File.Create(file))
            {
                book.Write(fs);
            }
        }

        // Windows paths as the caller builds them: "\\" (even doubled) becomes "/".
        internal static string MapPath(string p)
        {
            p = p.Replace('\\', '/');
            while (p.Contains("//"))
            {
                p = p.Replace("//", "/");
            }
            return p;
        }
    }

    public class Sheets
    {
        private readonly HSSFWorkbook book;
        private readonly Workbook owner;

        internal Sheets(HSSFWorkbook book, Workbook owner)
        {
            this.book = book;
            this.owner = owner;
        }

        /// <summary>
        /// Only a number is accepted; Excel's Worksheets also takes a sheet name, which here makes
        /// Convert.ToInt32 throw a FormatException.
        /// </summary>
        public object this[object Index]
        {
            get
            {
                int n = Convert.ToInt32(Index);
                if (n < 1 || n > book.NumberOfSheets)
                {
                    throw new COMException("Invalid index. (Exception from HRESULT: 0x8002000B (DISP_E_BADINDEX))", unchecked((int)0x8002000B));
                }
                return new Worksheet(book.GetSheetAt(n - 1), owner);
            }
        }
    }

    public class Worksheet
    {
        internal Worksheet(ISheet sheet, Workbook owner)
        {
            Cells = new Range(sheet, owner);
        }

        public Range Cells { get; }
    }

    public class Range
    {
        private readonly ISheet sheet;
        private readonly Workbook owner;

        internal Range(ISheet sheet, Workbook owner)
        {
            this.sheet = sheet;
            this.owner = owner;
        }

        // Row from 1; column a letter ("A", "AB") or a number from 1.
        public object this[int RowIndex, object ColumnIndex]
        {
            // Cells can only be written: there is no getter, whereas Excel's Cells[row, column]
            // returns a Range that can also be read.
            set
            {
                int col = 0;
                if (ColumnIndex is string letters)
                {
                    foreach (char c in letters.ToUpperInvariant())
                    {
                        col = col * 26 + (c - 'A' + 1);
                    }
                }
                else
                {
                    col = Convert.ToInt32(ColumnIndex);
                }
                IRow row = sheet.GetRow(RowIndex - 1) ?? sheet.CreateRow(RowIndex - 1);
                ICell cell = row.GetCell(col - 1) ?? row.CreateCell(col - 1);
                owner.Changed = true;
                switch (value)
                {
                    case null:
                        cell.SetBlank();
                        break;
                    case string text:
                        cell.SetCellValue(text);
                        break;
                    case bool flag:
                        cell.SetCellValue(flag);
                        break;
                    default:
                        cell.SetCellValue(Convert.ToDouble(value));
                        break;
                }
            }
        }
    }
}
