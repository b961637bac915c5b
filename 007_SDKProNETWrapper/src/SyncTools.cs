/*
 * Exposes accounting synchronization tasks to COM clients, each public method running one
 * operation of an SDKPro helper object while a progress form shows status. The cloud-accounting
 * methods share one sequence: widen and show the form, create the accounting object for a business
 * entity, copy ConnectionString into it, attach progress, error, finish and sometimes message
 * handlers that update or close the form, start the operation, then dispose the object. The finish
 * handlers of the accounts, business-segment and journal-entry-type downloads store their counts
 * in the Total properties. The sync and migration methods end by calling Dispose on this instance.
 */
using SDKPro;
using System;
using System.Threading;
using System.Windows.Forms;
using SDKProNETWrapper;

namespace SDKProNETWrapper
{
    /// <summary>
    /// ClassInterfaceType.None stops COM from generating a class interface, so clients reach this
    /// object only through ISyncTools and its fixed DispIds.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class SyncTools : ISyncTools, IDisposable
    {
        /// <summary>
        /// Copied into every accounting object created below before its operation starts; if no
        /// caller has set it, null is passed on.
        /// </summary>
        public string ConnectionString { get; set; }
        /// <summary>
        /// Set only by the accounts download's finish handler, as the next two are by their own
        /// downloads; if that finish event is not raised, the value from an earlier call stays.
        /// </summary>
        public int TotalProcessedAccounts { get; set; }
        public int TotalProcessedBusinessSegments { get; set; }
        public int TotalProcessedJournalEntryTypes { get; set; }

        /// <summary>
        /// Libera la instancia de la clase
        /// </summary>
        public void Dispose() { GC.SuppressFinalize(this); }

        /// <summary>
        /// Inicia la sincronización con Wopen.
        /// </summary>
        public void WopenSyncronization()
        {
            // Nothing starts unless the user answers Yes; both branches end with a message box
            // telling the user the outcome.
            if (MessageBox.Show("Se iniciará proceso de sincronización con Wopen, ¿Continuar?.", "Aviso", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                SDKProWopen wopen = new SDKProWopen();
                // No events feed this form, so its fixed text never changes and it stays on screen
                // only until the on-demand sync call returns.
                frmFakeProgress frm = new frmFakeProgress();

                frm.lblTitulo.Text = "Sincronizando con Wopen";
                frm.lblEstatus.Text = "Espere un momento por favor...";
                frm.Show();
                wopen.WopenSyncronizationOnDemand();
                frm.Hide();

                MessageBox.Show("Finalizó proceso de sincronización con Wopen", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                frm = null;
            }
            else MessageBox.Show("Proceso de sincronización cancelado", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            // Runs after both branches; Dispose only calls GC.SuppressFinalize, so it releases
            // nothing and the instance stays usable for further calls.
            Dispose();
        }

        /// <summary>
        /// Migra datos de la BD Modelo a la EngRef
        /// </summary>
        public void EngRefComboMigrations(string Filtros,
            bool ForzarBorrado, bool MostrarMensajes)
        {

            // Any exception from creating the migration object or from the copy is shown in a
            // message box and swallowed, so the COM caller gets a normal return.
            try
            {
                SDKProMigration migration = new SDKProMigration();
                migration.CopiarEngRefComboDesdeBDModelo(Filtros, ForzarBorrado, MostrarMensajes);
            }
            catch (Exception ex) { MessageBox.Show(ex.Message, "Ocurrio un error"); }
            Dispose();
        }

        /// <summary>
        /// Descarga lista de empresas de Britevex Contabiliza
        /// </summary>
        public void DownloadAccountingCompanies(string AuthorizationCode, long OwnedBusinessEntityID,
            bool ExistIdToken = false)
        {

            // The form, its title panel and its progress bar are widened by the same 100 pixels so
            // panel and bar still span the window; the other accounting methods use 150.
            frmFakeProgress frm = new frmFakeProgress();
            frm.Width = frm.Width + 100;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 100;
            frm.progressBar1.Width = frm.progressBar1.Width + 100;

            // DoWork starts true, and this method's progress handler never clears it, unlike the
            // handlers of the later methods.
            frm.DoWork = true;

            frm.lblTitulo.Text = "Britevex Contabiliza";
            frm.lblEstatus.Text = "Descargando información de empresas...";
            frm.Show();
            // Update forces an immediate repaint so the title and status text are drawn before the
            // long-running download call below starts.
            frm.Update();

            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(OwnedBusinessEntityID);
            cloudAccount.ConnectionString = ConnectionString;

            // Maximum is assigned before Value because a ProgressBar throws
            // ArgumentOutOfRangeException when Value is outside Minimum to Maximum; with max 40
            // and current 12 both succeed and the label reads "12 de 40: " plus the title.
            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                // Sleeps one second on the thread that raised the event for each step, so 40
                // companies add at least 40 seconds.
                Thread.Sleep(1000);

            };

            // With ExistIdToken true the AuthorizationCode argument is ignored and the accounting
            // object's own AuthorizationCode is left untouched.
            if (!ExistIdToken)
                cloudAccount.AuthorizationCode = AuthorizationCode;

            // Errors close the progress form and then report the message; this handler does not
            // rethrow the exception.
            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            cloudAccount.eCompaniesDownloaded += delegate ()
            {
                // Waits three seconds before closing, so the last progress text stays visible.
                Thread.Sleep(3000);
                frm.Close();
            };

            // Handlers are attached before this call so that events raised while it runs reach
            // them; the object is disposed once it returns.
            cloudAccount.DownloadCompanies();
            cloudAccount.Dispose();
        }

        /// <summary>
        /// Descargar lasa cuentas contables a una empresa de britevex contabiliza
        /// </summary>
        public void DownloadAccountingAccountsCatalog(string OwnedBusinessEntityID)
        {
            frmFakeProgress frm = new frmFakeProgress();
            frm.DoWork = true;

            frm.Width = frm.Width + 150;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 150;
            frm.progressBar1.Width = frm.progressBar1.Width + 150;

            frm.lblTitulo.Text = "BriteVex® Contabiliza";
            frm.lblEstatus.Text = "Descargando catálogo de cuentas";
            frm.Show();
            frm.Update();

            // Convert.ToInt64 turns a null ID into 0 and throws FormatException for non-numeric
            // text such as "12a", by which point the progress form is already showing.
            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            cloudAccount.ConnectionString = ConnectionString;

            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                // The first progress event clears DoWork, and nothing in this method sets it back.
                frm.DoWork = false;
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                // 10 ms per step, the shortest pause in this class: 2,000 accounts add about 20
                // seconds.
                Thread.Sleep(10);
            };

            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            cloudAccount.eGetAccountsFinish += delegate (int total)
            {
                // Stores the total the finish event reports, for the caller to read afterwards.
                TotalProcessedAccounts = total;
                frm.Close();
            };

            cloudAccount.GetAccounts("");
            cloudAccount.Dispose();
        }

        /// <summary>
        /// Descargar los segmentos de negocio de una empresa de britevex contabiliza
        /// </summary>
        public void DownloadAccountingBusinessSegments(string OwnedBusinessEntityID)
        {
            frmFakeProgress frm = new frmFakeProgress();
            frm.DoWork = true;
            frm.Width = frm.Width + 150;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 150;
            frm.progressBar1.Width = frm.progressBar1.Width + 150;

            frm.lblTitulo.Text = "BriteVex® Contabiliza";
            frm.lblEstatus.Text = "Descargando segmentos de negocio";
            frm.Show();
            frm.Update();

            // Same parsing as the accounts download: null gives 0, non-numeric text throws
            // FormatException.
            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            cloudAccount.ConnectionString = ConnectionString;

            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                frm.DoWork = false;
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                // 100 ms per step: 50 segments add about 5 seconds.
                Thread.Sleep(100);
            };

            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            cloudAccount.eGetBusinessSegmentsFinish += delegate (int total)
            {
                // Only this handler sets TotalProcessedBusinessSegments.
                TotalProcessedBusinessSegments = total;
                frm.Close();
            };

            cloudAccount.GetBusinessSegments();
            cloudAccount.Dispose();
        }

        /// <summary>
        /// Descargar tipos de poliza de una empresa de britevex contabiliza
        /// </summary>
        public void DownloadAccountingJournalEntryTypes(string OwnedBusinessEntityID)
        {
            frmFakeProgress frm = new frmFakeProgress();
            frm.DoWork = true;

            frm.Width = frm.Width + 150;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 150;
            frm.progressBar1.Width = frm.progressBar1.Width + 150;

            frm.lblTitulo.Text = "BriteVex® Contabiliza";
            frm.lblEstatus.Text = "Descargando tipos de poliza";
            frm.Show();
            frm.Update();

            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            cloudAccount.ConnectionString = ConnectionString;

            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                frm.DoWork = false;
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                Thread.Sleep(100);
            };

            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            cloudAccount.eGetJournalEntryTypesFinish += delegate (int total)
            {
                // Only this handler sets TotalProcessedJournalEntryTypes.
                TotalProcessedJournalEntryTypes = total;
                frm.Close();
            };

            cloudAccount.GetJournalEntryTypes();
            cloudAccount.Dispose();
        }

        /// <summary>
        /// Subir una cuenta contable a una empresa de britevex contabiliza
        /// </summary>
        public void UploadAccountingAccount(string OwnedBusinessEntityID, string code)
        {
            frmFakeProgress frm = new frmFakeProgress();

            frm.Width = frm.Width + 150;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 150;
            frm.progressBar1.Width = frm.progressBar1.Width + 150;

            frm.lblTitulo.Text = "BriteVex® Contabiliza";
            frm.lblEstatus.Text = "Sincronizando cuenta contable, espere un momento por favor...";

            frm.DoWork = true;
            frm.Show();
            frm.Update();

            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            cloudAccount.ConnectionString = ConnectionString;

            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                frm.DoWork = false;
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                Thread.Sleep(100);
            };

            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            // No count is reported for a single-account upload; finishing only closes the form.
            cloudAccount.ePostAccountFinish += delegate ()
            {
                frm.Close();
            };

            // Messages from the accounting object are shown while the progress form stays visible,
            // unlike the two journal methods, which hide the form first.
            cloudAccount.eMessage += delegate (string message)
            {
                MessageBox.Show(message, "Sincronizar cuenta", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            };

            cloudAccount.PostAccount(code);
            cloudAccount.Dispose();
        }

        /// <summary>
        /// Subir polizas a una empresa de britevex contabiliza
        /// </summary>
        public void UploadAccountingJournals(string OwnedBusinessEntityID, string AllIds)
        {
            frmFakeProgress frm = new frmFakeProgress();

            frm.Width = frm.Width + 150;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 150;
            frm.progressBar1.Width = frm.progressBar1.Width + 150;

            frm.lblTitulo.Text = "BriteVex® Contabiliza";
            frm.lblEstatus.Text = "Sincronizando, espere un momento por favor...";

            frm.DoWork = true;
            frm.Show();
            frm.Update();

            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            cloudAccount.ConnectionString = ConnectionString;

            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                // DoWork is cleared only while Maximum and Value change and is set back to true
                // before the label update, so it is true again after every progress event.
                frm.DoWork = false;
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;
                frm.DoWork = true;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                Thread.Sleep(100);
            };

            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            cloudAccount.ePostJournalsFinish += delegate ()
            {
                frm.Close();
            };

            cloudAccount.eMessage += delegate (string message)
            {
                // Hidden, not closed, so the form object stays valid for the finish handler's
                // later Close.
                frm.Hide();
                MessageBox.Show(message, "Sincronización de polizas", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            };

            // AllIds is passed through unchanged; its format is left to PostJournals.
            cloudAccount.PostJournals(AllIds);
            cloudAccount.Dispose();
        }

        /// <summary>
        /// Eliminar polizas de una empresa de britevex contabiliza
        /// </summary>
        public void DeleteAccountingJournals(string OwnedBusinessEntityID, string AllIds)
        {
            frmFakeProgress frm = new frmFakeProgress();

            frm.Width = frm.Width + 150;
            frm.pnlTitulo.Width = frm.pnlTitulo.Width + 150;
            frm.progressBar1.Width = frm.progressBar1.Width + 150;

            frm.lblTitulo.Text = "BriteVex® Contabiliza";
            frm.lblEstatus.Text = "Eliminando, espere un momento por favor...";

            frm.DoWork = true;
            frm.Show();
            frm.Update();

            SDKProCloudAccounting cloudAccount = new SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            cloudAccount.ConnectionString = ConnectionString;

            cloudAccount.eProgress += delegate (string title, int current, int max)
            {
                // Same DoWork toggle as the journal upload: cleared around the bar update, then
                // set back.
                frm.DoWork = false;
                frm.progressBar1.Maximum = max;
                frm.progressBar1.Value = current;
                frm.DoWork = true;

                frm.lblEstatus.Text = current + " de " + max + ": " + title;

                frm.Update();
                Thread.Sleep(100);
            };

            cloudAccount.eError += delegate (Exception ex)
            {
                frm.Close();
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            };

            cloudAccount.eDeleteJournalsFinish += delegate ()
            {
                frm.Close();
            };

            cloudAccount.eMessage += delegate (string message)
            {
                frm.Hide();
                MessageBox.Show(message, "Eliminando de polizas", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            };

            cloudAccount.DeleteJournals(AllIds);
            cloudAccount.Dispose();
        }
    }
}
