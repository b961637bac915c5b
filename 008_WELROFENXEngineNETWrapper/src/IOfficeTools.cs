/*
 * Single-method COM interface that turns an XML workbook definition into a workbook file at the
 * given path, returning success as a bool.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IOfficeTools
    {
        [DispId(1)]
        bool CreateWorkbook(string workbookDefinition, string pathFile);
    }
}
