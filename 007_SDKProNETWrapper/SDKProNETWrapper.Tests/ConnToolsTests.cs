/*
 * Checks that TestWopenConnection, pointed at loopback port 9 where the test expects no server,
 * shows exactly one message box and that its text starts with the Wopen connection error.
 */
using System.Windows.Forms;
using Xunit;

namespace SDKProNETWrapper.Tests
{
    [Collection("WinForms")]
    public class ConnToolsTests
    {
        [Fact]
        public void TestWopenConnection_WithoutDatabase_ShowsTheConnectionError()
        {
            var ui = Ui.Run(u => new ConnTools().TestWopenConnection("http://127.0.0.1:9", "a@b.mx", "clave"), DialogResult.OK);

            Assert.StartsWith("Error de conexión con Wopen.", Assert.Single(ui.Messages));
        }
    }
}
