/*
 * Tests OfficeTools.CreateWorkbook, which builds an .xlsx file from an XML definition of one
 * worksheet with optional ranges, cells and a frozen row count. Each test opens the file with
 * ClosedXML to check what was written, and the sheet is expected to be named Resultado. One test
 * also checks that the ClosedXML dependencies loaded in the process have the versions ClosedXML
 * references.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using ClosedXML.Excel;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class OfficeToolsTests
    {
        [Fact]
        public void CreateWorkbook_WritesCellsRangesAndFreeze()
        {
            using (var files = new TestFiles())
            {
                var path = Path.Combine(files.Folder, "reporte.xlsx");
                // The range merges and centers A1:B1 with a yellow fill. Cells are addressed by
                // 1-based Row and Column, and Freeze Rows='1' freezes the header row.
                var definition = @"<Workbook><Worksheet>
  <Ranges><Range Definition='A1:B1' Merge='true' HorizontalAlignment='Center' BackgroundColor='#FFFF00'/></Ranges>
  <Cells>
    <Cell Row='1' Column='1' Value='Ventas' Bold='true'/>
    <Cell Row='2' Column='2' Value='1234.5' NumberFormat='#,##0.00' RightBorder='true'/>
  </Cells>
  <Freeze Rows='1'/>
</Worksheet></Workbook>";

                Assert.True(new OfficeTools().CreateWorkbook(definition, path));

                using (var workbook = new XLWorkbook(path))
                {
                    var sheet = workbook.Worksheet("Resultado");
                    Assert.Equal("Ventas", sheet.Cell(1, 1).GetString());
                    Assert.True(sheet.Cell(1, 1).Style.Font.Bold);
                    Assert.True(sheet.Cell(1, 1).IsMerged());
                    // The value text 1234.5 must be stored as a number, not as text, for GetDouble
                    // to return it.
                    Assert.Equal(1234.5, sheet.Cell(2, 2).GetDouble());
                    Assert.Equal("#,##0.00", sheet.Cell(2, 2).Style.NumberFormat.Format);
                    // RightBorder='true' must come out as a thin right border.
                    Assert.Equal(XLBorderStyleValues.Thin, sheet.Cell(2, 2).Style.Border.RightBorder);
                    // SplitRow 1 is how ClosedXML reports that the first row is frozen.
                    Assert.Equal(1, sheet.SheetView.SplitRow);
                }
            }
        }

        [Fact]
        public void CreateWorkbook_LoadsClosedXmlDependenciesAtTheVersionsItNames()
        {
            // A COM host has no binding redirects, and its build copies a dependency only at a version that is named:
            // the Open XML, parser, font and number-format libraries must be the ones ClosedXML was built against. The
            // runtime's assemblies and the base-library backports (at the versions the SQL client names) are left aside.
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
            Assert.True(new OfficeTools().CreateWorkbook("<Workbook><Worksheet><Ranges/><Cells><Cell Row='1' Column='1' Value='Ventas'/></Cells></Worksheet></Workbook>", path));
            File.Delete(path);

            // Each reference is loaded by name, except names that start with mscorlib,
            // netstandard, System or Microsoft.Bcl, and the loaded version must equal the
            // referenced one exactly.
            foreach (var name in typeof(XLWorkbook).Assembly.GetReferencedAssemblies().Where(a => !new[] { "mscorlib", "netstandard", "System", "Microsoft.Bcl" }.Any(a.Name.StartsWith)))
                Assert.Equal(name.Version, Assembly.Load(name).GetName().Version);
        }

        [Fact]
        public void CreateWorkbook_WithoutRangesWritesTheCells()
        {
            using (var files = new TestFiles())
            {
                var path = Path.Combine(files.Folder, "lista.xlsx");

                // The Ranges element is left out entirely here, unlike the first test where it is
                // present but may be empty.
                Assert.True(new OfficeTools().CreateWorkbook("<Workbook><Worksheet><Cells><Cell Row='1' Column='1' Value='Ventas'/></Cells></Worksheet></Workbook>", path));

                using (var workbook = new XLWorkbook(path))
                    Assert.Equal("Ventas", workbook.Worksheet("Resultado").Cell(1, 1).GetString());
            }
        }

        [Fact]
        public void CreateWorkbook_WithoutWorksheetReturnsFalse()
        {
            // A workbook with no Worksheet element must give false rather than throw.
            Assert.False(new OfficeTools().CreateWorkbook("<Workbook/>", Path.GetTempFileName()));
        }
    }
}
