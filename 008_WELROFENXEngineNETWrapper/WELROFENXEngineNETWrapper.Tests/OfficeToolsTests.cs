using System.IO;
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
                    Assert.Equal("#,##0.00", sheet.Cell(2, 2).Style.NumberFormat.Format);
                    Assert.Equal(XLBorderStyleValues.Thin, sheet.Cell(2, 2).Style.Border.RightBorder);
                    Assert.Equal(1, sheet.SheetView.SplitRow);
                }
            }
        }

        [Fact]
        public void CreateWorkbook_WithoutWorksheetReturnsFalse()
        {
            Assert.False(new OfficeTools().CreateWorkbook("<Workbook/>", Path.GetTempFileName()));
        }
    }
}
