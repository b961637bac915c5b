/*
 * Turns an XML workbook definition into an Excel file on disk, using ClosedXML to build one sheet
 * named "Resultado" from the first Worksheet under the Workbook root. CreateWorkbook parses the
 * text and walks it in a fixed order. Range blocks get merging, alignment, outside borders and
 * fill. Cell entries get values and per-cell styles, Columns entries are resized to content, and
 * an optional Freeze entry pins rows and columns. Attribute strings become typed values inside
 * CreateWorkbook, and the private Set helpers then apply them to the shared worksheet.
 */
using System.Linq;
using System.Xml.Linq;

namespace WELROFEN.XEngineNETWrapper
{
    /// <summary>
    /// Provides Office tools.
    /// </summary>
    /// <remarks>
    /// Available for Excel.
    /// </remarks>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ComVisible(true)]
    public class OfficeTools : IOfficeTools
    {
        /// <summary>
        /// Creates a workbook (Excel) from a definition.
        /// </summary>
        /// <param name="workbookDefinition">Definition of the workbook.</param>
        /// <param name="pathFile">Pathfile where the result should be saved.</param>
        /// <returns>True if success, otherwise false.</returns>
        public bool CreateWorkbook(string workbookDefinition, string pathFile)
        {
            // XDocument.Parse throws on malformed XML instead of returning false, so only a
            // well-formed document with the wrong root or no Worksheet reaches the false returns
            // below.
            System.Xml.Linq.XDocument documentDefinition = System.Xml.Linq.XDocument.Parse(workbookDefinition);

            // Element only looks at direct children of the document, so the root element itself
            // must be named Workbook, compared case-sensitively.
            System.Xml.Linq.XElement workbookElement = documentDefinition.Element("Workbook");

            if (workbookElement == null)
            {
                return false;
            }

            ClosedXML.Excel.XLWorkbook workbook = new ClosedXML.Excel.XLWorkbook();

            System.Xml.Linq.XElement worksheetElement = documentDefinition.Element("Workbook").Element("Worksheet");

            if (worksheetElement == null)
            {
                return false;
            }

            // The sheet name is fixed and a definition cannot choose it; any further Worksheet
            // siblings are ignored because Element returns only the first match.
            ClosedXML.Excel.IXLWorksheet worksheet = workbook.Worksheets.Add("Resultado");

            // Process Merging/FormatoAlineacion
            System.Collections.Generic.List<System.Xml.Linq.XElement> rangesList = documentDefinition.Element("Workbook").Element("Worksheet").Elements("Ranges").Elements("Range").ToList();

            // Ranges are gathered from every Ranges container under the worksheet, and having none
            // just gives an empty loop. They run before the cells, so cell-level settings applied
            // later win on the same cells.
            foreach (System.Xml.Linq.XElement rangeElement in rangesList)
            {
                // Definition is required and is passed straight to worksheet.Range, so it holds an
                // address such as "A1:D1".
                string stringRange = rangeElement.Attribute("Definition").Value;
                // Convert.ToBoolean accepts "true" or "false" in any letter case and throws
                // FormatException on anything else, such as "1" or "yes"; an absent attribute
                // means false.
                bool doMerge = rangeElement.Attribute("Merge") != null ? System.Convert.ToBoolean(rangeElement.Attribute("Merge").Value) : false;
                bool doOutsideBorder = rangeElement.Attribute("OutsideBorder") != null ? System.Convert.ToBoolean(rangeElement.Attribute("OutsideBorder").Value) : false;
                string backgroundColor = rangeElement.Attribute("BackgroundColor") != null ? rangeElement.Attribute("BackgroundColor").Value : null;
                int? horizontalAlignment = null;

                if (rangeElement.Attribute("HorizontalAlignment") != null)
                {
                    // Unknown alignment names come back as null, so the range keeps its current
                    // alignment.
                    horizontalAlignment = this.GetHorizontalAlignment(rangeElement.Attribute("HorizontalAlignment").Value);
                }

                this.SetRangeSettings(worksheet, stringRange, doMerge, doOutsideBorder, backgroundColor, horizontalAlignment);
            }

            // Process Values
            System.Collections.Generic.List<System.Xml.Linq.XElement> cellsList = documentDefinition.Element("Workbook").Element("Worksheet").Element("Cells").Elements("Cell").ToList();

            foreach (System.Xml.Linq.XElement cellElement in cellsList)
            {
                // Row and Column are required whole numbers handed to worksheet.Cell, which counts
                // from 1, so Row="1" Column="2" addresses B1.
                int row = System.Convert.ToInt32(cellElement.Attribute("Row").Value);
                int column = System.Convert.ToInt32(cellElement.Attribute("Column").Value);
                // A missing Value becomes an empty string, which GetCellValue keeps as text, so
                // the cell is still written and styled.
                object value = cellElement.Attribute("Value") != null ? cellElement.Attribute("Value").Value : string.Empty;
                bool isBold = cellElement.Attribute("Bold") != null ? System.Convert.ToBoolean(cellElement.Attribute("Bold").Value) : false;
                string numberFormat = cellElement.Attribute("NumberFormat") != null ? cellElement.Attribute("NumberFormat").Value : null;
                string dateFormat = cellElement.Attribute("DateFormat") != null ? cellElement.Attribute("DateFormat").Value : null;
                bool hasTopBorder = cellElement.Attribute("TopBorder") != null ? System.Convert.ToBoolean(cellElement.Attribute("TopBorder").Value) : false;
                bool hasBottomBorder = cellElement.Attribute("BottomBorder") != null ? System.Convert.ToBoolean(cellElement.Attribute("BottomBorder").Value) : false;
                bool hasLeftBorder = cellElement.Attribute("LeftBorder") != null ? System.Convert.ToBoolean(cellElement.Attribute("LeftBorder").Value) : false;
                bool hasRightBorder = cellElement.Attribute("RightBorder") != null ? System.Convert.ToBoolean(cellElement.Attribute("RightBorder").Value) : false;
                string backgroundColor = cellElement.Attribute("BackgroundColor") != null ? cellElement.Attribute("BackgroundColor").Value : null;
                string fontColor = cellElement.Attribute("FontColor") != null ? cellElement.Attribute("FontColor").Value : null;
                // FontSize must be a whole number because it goes through Convert.ToInt32 before
                // widening to double; "11" gives 11.0.
                double? fontSize = cellElement.Attribute("FontSize") != null ? System.Convert.ToInt32(cellElement.Attribute("FontSize").Value) : null;
                int? horizontalAlignment = null;

                if (cellElement.Attribute("HorizontalAlignment") != null)
                {
                    horizontalAlignment = this.GetHorizontalAlignment(cellElement.Attribute("HorizontalAlignment").Value);
                }

                // SetCellValue writes all four borders every time, so a cell listed here without
                // border attributes clears any edge that a Range's OutsideBorder drew on it.
                this.SetCellValue(
                    worksheet,
                    row,
                    column,
                    value,
                    isBold,
                    numberFormat,
                    dateFormat,
                    hasTopBorder,
                    hasBottomBorder,
                    hasLeftBorder,
                    hasRightBorder,
                    backgroundColor,
                    fontColor,
                    fontSize,
                    horizontalAlignment
                );
            }

            // Set Column Manages
            System.Collections.Generic.List<System.Xml.Linq.XElement> columnsList = documentDefinition.Element("Workbook").Element("Worksheet").Elements("Columns").ToList();

            // Each Columns element is one entry carrying its own Range and AdjustToContents
            // attributes; it has no child elements to read.
            foreach (System.Xml.Linq.XElement columnElement in columnsList)
            {
                string rangeColumns = columnElement.Attribute("Range").Value;
                bool adjustToContents = columnElement.Attribute("AdjustToContents") != null ? System.Convert.ToBoolean(columnElement.Attribute("AdjustToContents").Value) : false;
                // Widths are fitted only after all values are written, so AdjustToContents
                // measures the final text rather than empty columns.
                this.SetColumnsSettings(worksheet, rangeColumns, adjustToContents);
            }

            // Set Freeze Rows/Columns
            System.Xml.Linq.XElement freezeElement = documentDefinition.Element("Workbook").Element("Worksheet").Elements("Freeze").FirstOrDefault();

            // Only the first Freeze element counts; without one, nothing is frozen.
            if (freezeElement != null)
            {
                // Rows and Columns are each optional; a missing one is passed as null and skipped
                // by SetFreezeRowsColumns.
                int? rows = freezeElement.Attribute("Rows") != null ? System.Convert.ToInt32(freezeElement.Attribute("Rows").Value) : null;
                int? columns = freezeElement.Attribute("Columns") != null ? System.Convert.ToInt32(freezeElement.Attribute("Columns").Value) : null;
                this.SetFreezeRowsColumns(worksheet, rows, columns);
            }

            // SaveAs writes the file at pathFile, and any error it raises reaches the caller
            // instead of becoming a false return.
            workbook.SaveAs(pathFile);

            return true;
        }

        /// <summary>
        /// Sets the value for the cell informed.
        /// </summary>
        /// <param name="worksheet">Current worksheet.</param>
        /// <param name="row">Row.</param>
        /// <param name="column">Column.</param>
        /// <param name="value">Value.</param>
        /// <param name="isBold">True if bold, otherwise false.</param>
        /// <param name="numberFormat">Number Format.</param>
        /// <param name="hasTopBorder">True if has top border, otherwise false.</param>
        /// <param name="hasBottomBorder">True if has bottom border, otherwise false.</param>
        /// <param name="hasLeftBorder">True if has left border, otherwise false.</param>
        /// <param name="hasRightBorder">True if has right border, otherwise false.</param>
        /// <param name="backgroundColor">Background Color.</param>
        /// <param name="fontColor">Font Color.</param>
        /// <param name="fontSize">Font Size.</param>
        /// <param name="horizontalAlignment">Horizontal alignment.</param>
        private void SetCellValue(ClosedXML.Excel.IXLWorksheet worksheet, int row, int column, object value, bool isBold, string numberFormat, string dateFormat, bool hasTopBorder, bool hasBottomBorder, bool hasLeftBorder, bool hasRightBorder, string backgroundColor, string fontColor, double? fontSize, int? horizontalAlignment)
        {
            // The string is re-read by GetCellValue so that numbers, times, dates and booleans
            // land in the cell typed rather than as text. Each later step fetches the same cell
            // again by row and column.
            worksheet.Cell(row, column).Value = this.GetCellValue(System.Convert.ToString(value));
            worksheet.Cell(row, column).Style.Font.Bold = isBold;
            // Borders are set to None when not requested rather than left alone, so the cell's
            // four edges always match its own definition.
            worksheet.Cell(row, column).Style.Border.BottomBorder = hasBottomBorder ? ClosedXML.Excel.XLBorderStyleValues.Thin : ClosedXML.Excel.XLBorderStyleValues.None;
            worksheet.Cell(row, column).Style.Border.TopBorder = hasTopBorder ? ClosedXML.Excel.XLBorderStyleValues.Thin : ClosedXML.Excel.XLBorderStyleValues.None;
            worksheet.Cell(row, column).Style.Border.LeftBorder = hasLeftBorder ? ClosedXML.Excel.XLBorderStyleValues.Thin : ClosedXML.Excel.XLBorderStyleValues.None;
            worksheet.Cell(row, column).Style.Border.RightBorder = hasRightBorder ? ClosedXML.Excel.XLBorderStyleValues.Thin : ClosedXML.Excel.XLBorderStyleValues.None;

            // Empty or missing formats leave the cell's existing format untouched; DateFormat is
            // applied after NumberFormat.
            if (!string.IsNullOrEmpty(numberFormat))
            {
                worksheet.Cell(row, column).Style.NumberFormat.Format = numberFormat;
            }

            if (!string.IsNullOrEmpty(dateFormat))
            {
                worksheet.Cell(row, column).Style.DateFormat.Format = dateFormat;
            }

            if (!string.IsNullOrEmpty(backgroundColor))
            {
                // XLColor.FromHtml takes an HTML-style color string such as "#FF0000".
                worksheet.Cell(row, column).Style.Fill.BackgroundColor = ClosedXML.Excel.XLColor.FromHtml(backgroundColor);
            }

            if (!string.IsNullOrEmpty(fontColor))
            {
                worksheet.Cell(row, column).Style.Font.FontColor = ClosedXML.Excel.XLColor.FromHtml(fontColor);
            }

            if (fontSize.HasValue)
            {
                worksheet.Cell(row, column).Style.Font.FontSize = fontSize.Value;
            }

            if (horizontalAlignment.HasValue)
            {
                // The cast relies on the numbers from GetHorizontalAlignment matching the members
                // of XLAlignmentHorizontalValues.
                worksheet.Cell(row, column).Style.Alignment.Horizontal = (ClosedXML.Excel.XLAlignmentHorizontalValues)horizontalAlignment.Value;
            }
        }

        /// <summary>
        /// Reads a number, a time, a date or true/false out of the text, as ClosedXML 0.95 did when a cell was given
        /// text; later versions keep text as text.
        /// </summary>
        /// <param name="text">Value as the definition gives it.</param>
        /// <returns>The cell value.</returns>
        private ClosedXML.Excel.XLCellValue GetCellValue(string text)
        {
            // The order of the checks decides the type. A number is tried first with the invariant
            // culture and NumberStyles.Float, so "1.5" and "1e3" become 1.5 and 1000 whatever the
            // machine's locale.
            if (double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double number)) return number;
            // TimeSpan is tried before DateTime, so "12:30" becomes a duration of 12 hours 30
            // minutes rather than a time of day. Both this parse and the DateTime parse use the
            // current culture.
            if (System.TimeSpan.TryParse(text, out System.TimeSpan time)) return time;
            if (System.DateTime.TryParse(text, out System.DateTime date)) return date;
            // bool.TryParse accepts "True" or "false" in any case. Anything left, including an
            // empty string, stays text.
            if (bool.TryParse(text, out bool flag)) return flag;
            return text;
        }

        /// <summary>
        /// Sets the range settings.
        /// </summary>
        /// <param name="worksheet">Current worksheet.</param>
        /// <param name="range">Definition of the range.</param>
        /// <param name="merged">True if merged is required, otherwise false.</param>
        /// <param name="outsideBordered">True if an outer boarder is required, otherwise false.</param>
        /// <param name="backgroundColor">Color of the background of the range.</param>
        /// <param name="horizontalAlignment">Horizontal alignment.</param>
        private void SetRangeSettings(ClosedXML.Excel.IXLWorksheet worksheet, string range, bool merged, bool outsideBordered, string backgroundColor, int? horizontalAlignment)
        {
            // Merging runs first, and the style steps below then act on the whole range address,
            // merged or not.
            if (merged)
            {
                worksheet.Range(range).Merge();
            }

            if (horizontalAlignment.HasValue)
            {
                // This uses the same cast as SetCellValue, so a Cell entry with its own alignment
                // later overrides the range's value for that cell.
                worksheet.Range(range).Style.Alignment.Horizontal = (ClosedXML.Excel.XLAlignmentHorizontalValues)horizontalAlignment.Value;
            }

            // An unset OutsideBorder is written as None, so it can remove a border that an earlier
            // range put on the same edges.
            if (outsideBordered)
            {
                worksheet.Range(range).Style.Border.OutsideBorder = ClosedXML.Excel.XLBorderStyleValues.Thin;
            }
            else
            {
                worksheet.Range(range).Style.Border.OutsideBorder = ClosedXML.Excel.XLBorderStyleValues.None;
            }

            if (!string.IsNullOrEmpty(backgroundColor))
            {
                // The fill covers every cell in the range. A Cell entry with its own
                // BackgroundColor overrides it because cells are processed afterwards.
                worksheet.Range(range).Style.Fill.BackgroundColor = ClosedXML.Excel.XLColor.FromHtml(backgroundColor);
            }
        }

        /// <summary>
        /// Sets the columns settings.
        /// </summary>
        /// <param name="worksheet">Current worksheet.</param>
        /// <param name="rangeColumns">Definition of the range.</param>
        /// <param name="adjustToContents">Adjust to contents.</param>
        private void SetColumnsSettings(ClosedXML.Excel.IXLWorksheet worksheet, string rangeColumns, bool adjustToContents)
        {
            // When false, nothing happens and widths stay at the sheet default. rangeColumns is a
            // column address such as "A:C".
            if (adjustToContents)
            {
                worksheet.Columns(rangeColumns).AdjustToContents();
            }
        }

        /// <summary>
        /// Sets the freezing rows and columns
        /// </summary>
        /// <param name="worksheet">Current Worksheet</param>
        /// <param name="rows">Rows to freeze</param>
        /// <param name="columns">Columns to freeze</param>
        private void SetFreezeRowsColumns(ClosedXML.Excel.IXLWorksheet worksheet, int? rows, int? columns)
        {
            if (rows != null)
            {
                // FreezeRows(2) keeps the top two rows in view while scrolling. Rows and columns
                // are handled independently, so either may be given alone.
                worksheet.SheetView.FreezeRows(rows.Value);
            }

            if (columns != null)
            {
                worksheet.SheetView.FreezeColumns(columns.Value);
            }
        }

        /// <summary>
        /// Gets the horizontal alignment value.
        /// </summary>
        /// <param name="stringHorizontalAlignment">Horizontal alignment sting.</param>
        /// <returns>The horizontal alignment value.</returns>
        private int? GetHorizontalAlignment(string stringHorizontalAlignment)
        {
            int? horizontalAlignment = null;

            // Matching is exact and case-sensitive, so "center" or any unknown text falls through
            // and returns null, which leaves alignment unset in both callers. The numbers 0 to 7
            // follow the alphabetical order of these eight names, and the callers cast them
            // directly to XLAlignmentHorizontalValues.
            switch (stringHorizontalAlignment)
            {
                case "Center":
                    horizontalAlignment = 0;
                    break;
                case "CenterContinuous":
                    horizontalAlignment = 1;
                    break;
                case "Distributed":
                    horizontalAlignment = 2;
                    break;
                case "Fill":
                    horizontalAlignment = 3;
                    break;
                case "General":
                    horizontalAlignment = 4;
                    break;
                case "Justify":
                    horizontalAlignment = 5;
                    break;
                case "Left":
                    horizontalAlignment = 6;
                    break;
                case "Right":
                    horizontalAlignment = 7;
                    break;
            }

            return horizontalAlignment;
        }
    }
}
