/*
 * Writes a small sheet through the ExcelApplication wrappers: text, a number given as text, a
 * number, a bold SUM formula, a font and a merge. It saves the sheet as xls, then opens the file
 * in a second ExcelApplication and checks that all of it survives the round trip.
 */
using System;
using System.Globalization;
using System.IO;
using GaldaTix.Utils.Excel;
using Xunit;

namespace GaldaTix.Tests
{
    public class ExcelTests
    {
        // Отчёт, как у сверки ST-Chicago: книга через Excel.Application (заменитель stubs/Excel), сохранение в xls
        // и чтение обратно.
        [Fact]
        public void ReportSavedAsXlsIsReadBackThroughWrappers()
        {
            // A GUID in the name keeps parallel runs apart, and the finally block deletes the file
            // even when an assertion fails.
            var file = Path.Combine(Path.GetTempPath(), "galdatix-report-" + Guid.NewGuid() + ".xls");
            try
            {
                using (var app = new ExcelApplication(true))
                {
                    var sheet = app.Workbooks.Add().Worksheets.GetWorksheet(1);
                    sheet.GetRange("A1").Value = "Склад";
                    // Written as text, but read back below as the number 10.0.
                    sheet.GetRange("B1").Value = "10";
                    sheet.GetRange("B2").Value = 5;
                    var total = sheet.GetRange("B3");
                    // The formula is given in en-US form, and it reads back as the same text
                    // below.
                    total.FormulaCulture = new CultureInfo("en-US");
                    total.Formula = "=SUM(B1:B2)";
                    total.Font.Bold = true;
                    sheet.GetRange("A1").Font = new Font("Arial", 14);
                    // Merges A1:A2 with vertical centring, which is then read back from A1.
                    sheet.GetRange("A1:A2").SetMerge(XlHorisontalAlignment.xlGeneral, XlVerticalAlignment.xlCenter);
                    app.Workbooks.GetWorkbook(1).SaveAs(file);
                }

                using (var app = new ExcelApplication(true))
                {
                    var read = app.Workbooks.Open(file).Worksheets.GetWorksheet(1);
                    // GetCell takes row then column, one-based, so (1, 2) is B1 and (3, 2) is the
                    // formula cell B3.
                    Assert.Equal("Склад", read.GetCell(1, 1).Value);
                    Assert.Equal(10.0, read.GetCell(1, 2).Value);
                    // 10 + 5 = 15: the text "10" counts as a number in the sum.
                    Assert.Equal(15.0, read.GetCell(3, 2).Value);
                    Assert.Equal("=SUM(B1:B2)", read.GetCell(3, 2).Formula);
                    Assert.True(read.GetCell(3, 2).Font.Bold);
                    Assert.Equal("Arial", read.GetCell(1, 1).Font.Name);
                    Assert.Equal(14, read.GetCell(1, 1).Font.Size);
                    Assert.Equal(XlVerticalAlignment.xlCenter, read.GetCell(1, 1).VerticalAlignment);
                    // The last used cell is B3, so the used range ends at row 3.
                    Assert.Equal(3, read.GetUsedRange().SpecialCells(XlCellType.xlCellTypeLastCell).Row);
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
