/*
 * Runs SyncTools.WopenSyncronization on Ui's STA thread. The confirmation box is answered with Yes
 * or No and the next box with OK. The tests then check the message texts and whether the progress
 * form was shown.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace SDKProNETWrapper.Tests
{
    [Collection("WinForms")]
    public class SyncToolsTests
    {
        [Fact]
        public void WopenSyncronization_ShowsTheProgressFormWhileTheSyncRunsAndHidesItAfter()
        {
            var ui = Ui.Run(u => new SyncTools().WopenSyncronization(), DialogResult.Yes, DialogResult.OK);

            Assert.Equal(2, ui.Messages.Count);
            Assert.StartsWith("Se iniciará proceso de sincronización con Wopen", ui.Messages[0]);
            Assert.Equal("Finalizó proceso de sincronización con Wopen", ui.Messages[1]);
            var progress = ui.FormsSeen.OfType<frmFakeProgress>().Single();
            Assert.Equal("Sincronizando con Wopen", progress.lblTitulo.Text);
            // Ui's timer saw the form while the sync ran, but it must be hidden by the time Run
            // returns.
            Assert.False(progress.Visible);
        }

        [Fact]
        public void WopenSyncronization_AnsweredNo_IsCancelledWithoutProgressForm()
        {
            var ui = Ui.Run(u => new SyncTools().WopenSyncronization(), DialogResult.No, DialogResult.OK);

            Assert.Equal("Proceso de sincronización cancelado", ui.Messages.Last());
            // When the answer is No, no progress form may be open at any timer scan of the open
            // forms.
            Assert.Empty(ui.FormsSeen.OfType<frmFakeProgress>());
        }
    }
}
