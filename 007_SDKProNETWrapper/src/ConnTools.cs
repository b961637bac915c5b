using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using SDKPro.Models.CloudAccounting;

namespace SDKProNETWrapper
{
    /// <summary>
    /// Representa funcionalidades relacionadas con la conexión a aplicaciones.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class ConnTools: IConnTools, IDisposable
    {
        private string _token = string.Empty;

        /// <summary>
        /// Obtiene o establece la cadena de conexión.
        /// </summary>
        public string ConnectionString { get; set; }
        #region [ Métodos Wopen ]

        /// <summary>
        /// Realiza la prueba de conexión con Wopen.
        /// </summary>
        /// <param name="wopenUrl">URL del servidor Wopen.</param>
        /// <param name="wopenUser">Nombre del usuario Wopen.</param>
        /// <param name="wopenPassword">Contraseña proporcionada por Wopen.</param>
        public void TestWopenConnection(string wopenUrl, string wopenUser, string wopenPassword) 
        {
            var sdkWopen = new SDKPro.SDKProWopen();
            if (sdkWopen.WopenSyncronizationAuthetication(wopenUrl, wopenUser, wopenPassword))
            {
                MessageBox.Show("Conexión exitosa con Wopen", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else
            {
                MessageBox.Show("Error de conexión con Wopen. Asegúrese de que la URL sea una dirección válida y que el usuario y/o contraseña sean correctos.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            this.Dispose();
        }


        #endregion

        #region [Métodos Cloud Accounting]
        /// <summary>
        /// Muestra la venta de login de cloud accounting
        /// </summary>
        /// <param name="OwnedBusinessEntityID">Id de la entidad.</param>
        public void ShowCloudAccountingLogin(string OwnedBusinessEntityID)
        {
            //Valida si existe token guardado
            SDKPro.SDKProCloudAccounting sdkCloudAccounting = new SDKPro.SDKProCloudAccounting(Convert.ToInt64(OwnedBusinessEntityID));
            sdkCloudAccounting.ConnectionString = ConnectionString;
            bool idTokenExist = sdkCloudAccounting.IdTokenExist();
            int cloudAccountingEnvironment = sdkCloudAccounting.CloudAccountingEnvironment;
            string cloudAccountingUrlAuthorization = sdkCloudAccounting.CloudAccountingUrlAuthorization;
            sdkCloudAccounting.Dispose();
            sdkCloudAccounting = null;

            SyncTools sync = null;

            //Si no hay token, solicita el Login
            if (!idTokenExist) 
            {
                sync = new SyncTools();
                sync.ConnectionString = this.ConnectionString;
                frmLoginCloudAccounting frmBrowser = new frmLoginCloudAccounting();
                frmBrowser.OwnedBusinessEntityID = Convert.ToInt64(OwnedBusinessEntityID);
                frmBrowser.CloudAccountingEnvironment = cloudAccountingEnvironment;
                frmBrowser.URLAuthorization = cloudAccountingUrlAuthorization;
                frmBrowser.eAuthenticated += (sender, args) => 
                {
                    sync.DownloadAccountingCompanies(((AuthorizationCodeArgs)args).Code, Convert.ToInt64(OwnedBusinessEntityID), false);
                    frmBrowser.Close();
                };
                frmBrowser.Show();
            }
            else //Si ya existe token valida y descarga los catalogos
            {
                sync = new SyncTools();
                sync.ConnectionString = this.ConnectionString;
                sync.DownloadAccountingCompanies("", Convert.ToInt64(OwnedBusinessEntityID), idTokenExist);                
            }
        }
        #endregion

        #region [Métodos QR Factura]

        /// <summary>
        /// Realiza la prueba de conexión con QR Factura.
        /// </summary>
        /// <param name="ownedBusinessEntityId">Id interno de QR Factura de la empresa.</param>
        /// <param name="qrInvoiceBusinessId">ID de la empresa asignado por QR Factura.</param>
        /// <param name="qrInvoiceUser">Nombre del usuario de QR Factura.</param>
        /// <param name="qrInvoicePassword">Contraseña de QR Factura.</param>
        public void TestQRInvoiceConnection(string ownedBusinessEntityId, string qrInvoiceBusinessId, string qrInvoiceUser, string qrInvoicePassword)
        {
            String token = null;
            String authorization = null;
            var sdkQR = new SDKPro.SDKProQR(this.ConnectionString, Convert.ToInt64(ownedBusinessEntityId));

            if (sdkQR.QRLogin(qrInvoiceBusinessId, qrInvoiceUser, qrInvoicePassword, ref token, ref authorization))
            {
                MessageBox.Show("Conexión exitosa con QR Factura", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else
            {
                MessageBox.Show("Error de conexión con QR Factura. Asegúrese que el usuario y/o contraseña sean correctos.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            this.Dispose();
        }

        /// <summary>
        /// Cambia el estatus de la solicitud de un mensaje de QR Factura.
        /// </summary>
        /// <param name="ownedBusinessEntityId">Id interno de QR Factura de la empresa.</param>
        /// <param name="qrInvoiceBusinessId">ID de la empresa asignado por QR Factura.</param>
        /// <param name="qrInvoiceUser">Nombre del usuario de QR Factura.</param>
        /// <param name="qrInvoicePassword">Contraseña de QR Factura.</param>
        /// <param name="qrUUID">ID de la solicitud del cual se desea cambiar el estatus.</param>
        /// <param name="StatusID">ID del estatus de la solicitud.</param>
        public void ChangeQRStatus(string ownedBusinessEntityId, string qrInvoiceBusinessId, string qrInvoiceUser, string qrInvoicePassword, string qrUUID, string StatusID)
        {
            string error = null;
            var sdkQR = new SDKPro.SDKProQR(this.ConnectionString, Convert.ToInt64(ownedBusinessEntityId));

            if (String.IsNullOrEmpty(_token)) 
            {

                if (!sdkQR.QRLogin(qrInvoiceBusinessId, qrInvoiceUser, qrInvoicePassword, ref _token, ref error))
                {
                    MessageBox.Show("Error de conexión con QR Factura. Asegúrese que el usuario y/o contraseña sean correctos.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }
            
           
            if (!sdkQR.QRCambiarEstatus(_token, qrUUID, int.Parse(StatusID), ref error))
            {
                MessageBox.Show($"Ocurrio un error al cambiar el estatus de la solicitud.{error}", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            this.Dispose();
        }

        /// <summary>
        /// Cambia el estatus de la factura de un mensaje de QR Factura.
        /// </summary>
        /// <param name="ownedBusinessEntityId">Id interno de QR Factura de la empresa.</param>
        /// <param name="qrInvoiceBusinessId">ID de la empresa asignado por QR Factura.</param>
        /// <param name="qrInvoiceUser">Nombre del usuario de QR Factura.</param>
        /// <param name="qrInvoicePassword">Contraseña de QR Factura.</param>
        /// <param name="qrUUID">ID de la solicitud del cual se desea cambiar el estatus.</param>
        /// <param name="StatusID">ID del estatus de la factura.</param>
        public void ChangeQRStatusFactura(string ownedBusinessEntityId, string qrInvoiceBusinessId, string qrInvoiceUser, string qrInvoicePassword, string qrUUID, string StatusID)
        {
            string error = null;
            var sdkQR = new SDKPro.SDKProQR(this.ConnectionString, Convert.ToInt64(ownedBusinessEntityId));

            if (String.IsNullOrEmpty(_token))
            {
                if (!sdkQR.QRLogin(qrInvoiceBusinessId, qrInvoiceUser, qrInvoicePassword, ref _token, ref error))
                {
                    MessageBox.Show("Error de conexión con QR Factura. Asegúrese que el usuario y/o contraseña sean correctos.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }


            if (!sdkQR.QRCambiarEstatusFactura(_token, qrUUID, int.Parse(StatusID), ref error))
            {
                MessageBox.Show($"Ocurrio un error al cambiar el estatus de la factura.{error}", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            this.Dispose();
        }
        #endregion

        #region [Métodos Base]
        /// <summary>
        /// Suprime que el sistema de recolección de basura llame al finalizador del objeto especificado.
        /// </summary>
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
