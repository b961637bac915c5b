/*
 * Reports whether a Windows service with a given name is registered on the local machine. It does
 * this by scanning the list of services that ServiceController returns.
 */
using System.Linq;
using System.Runtime.InteropServices;
using System.ServiceProcess;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    public interface IWindowsServiceTools
    {
        bool IsWindowsServiceInstalled(string serviceName);
    }

    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
	public class WindowsServiceTools : IWindowsServiceTools
	{
		public bool IsWindowsServiceInstalled(string serviceName)
		{
			// The name comparison is ordinal and case-sensitive.
			var service = ServiceController.GetServices().FirstOrDefault(s => s.ServiceName.Equals(serviceName));
			if (service == null) return false;
			return true;
		}
	}
}
