/*
 * Hosts an embedded Chromium browser that opens the cloud accounting authorization page. It
 * watches every frame navigation for an authorization code in the URL and raises eAuthenticated
 * with that code and the entity id. Callers must set OwnedBusinessEntityID,
 * CloudAccountingEnvironment and URLAuthorization before the form loads, because Load builds the
 * final request URL from them.
 */
using System;
using System.Windows.Forms;
using CefSharp;
using CefSharp.WinForms;
using System.Diagnostics;
using SDKPro.Models.CloudAccounting;

namespace SDKProNETWrapper
{
    public partial class frmLoginCloudAccounting : Form
    {
        private ChromiumWebBrowser browser;
        
        /// <summary>
        /// Raised with an AuthorizationCodeArgs as its EventArgs, so subscribers cast args to read
        /// Code.
        /// </summary>
        public event EventHandler eAuthenticated;

        /// <summary>
        /// Obtiene o establece el Id de la entidad.
        /// </summary>
        public long OwnedBusinessEntityID { get; set; }

        /// <summary>
        /// Obtiene o establece el ambiente de cloud accounting.
        /// </summary>
        public int CloudAccountingEnvironment { get; set; }

        /// <summary>
        /// Obtiene o establece la URL de autorización
        /// </summary>
        public string URLAuthorization { get; set; }

        /// <summary>
        /// Obtiene o establece el valor que indica si el navegador fue recargado.
        /// </summary>
        private bool IsReloaded { get; set; }

        public frmLoginCloudAccounting()
        {
            InitializeComponent();                        
        }

        private void frmLoginCloudAccounting_Load(object sender, EventArgs e)
        {
            //Se desactiva la validación entre threads
            Form.CheckForIllegalCrossThreadCalls = false;
            
            // Only 1 selects the first tenant and client settings; any other value, including 0,
            // selects the second. String.Format fills a {0} placeholder in URLAuthorization with
            // the tenant name.
            if (this.CloudAccountingEnvironment == 1)
            {
                URLAuthorization = String.Format(URLAuthorization, "galmetixqas");
                // The appended text starts with '&', so URLAuthorization must already hold a query
                // string. It adds the authorization-code request parameters, and prompt=login asks
                // for a fresh sign-in each time.
                URLAuthorization = URLAuthorization + "&client_id=YOUR_QAS_CLIENT_ID&redirect_uri=https%3A%2F%2Fjwt.io%2F&scope=openid%20offline_access%20https%3A%2F%2Fgalmetixqas.onmicrosoft.com/accounting/acc_write&response_type=code&nonce=defaultNonce&prompt=login";
            }
            else
            {
                URLAuthorization = String.Format(URLAuthorization, "galmetix");
                URLAuthorization = URLAuthorization + "&client_id=YOUR_CLIENT_ID&redirect_uri=https%3A%2F%2Fjwt.io%2F&scope=openid%20offline_access%20https%3A%2F%2Fgalmetix.onmicrosoft.com/accounting/acc_write&response_type=code&nonce=defaultNonce&prompt=login";
            }

             // Configuramos Cefsharp para que use otro puerto y así poder evitar error de uso si existe otra instancia de Cefsharp activa.
             CefSettings settings = new CefSettings();
            settings.RemoteDebuggingPort = 8088;

            browser = new ChromiumWebBrowser(URLAuthorization) { Dock = DockStyle.Fill };
            // Cef.Initialize runs once per process, so if an earlier form already initialized it,
            // these settings are ignored.
            if (Cef.IsInitialized != true) Cef.Initialize(settings);
            browser.FrameLoadStart += this.OnFrameLoadStart;
            this.Controls.Add(browser);
        }
        private void OnFrameLoadStart(object sender, FrameLoadStartEventArgs args)
        {
            string code = string.Empty;
            code = args.Url.ToString();
            // Takes the text between the first and second '=' after "code=". For example,
            // "...?code=abc" gives "code=abc", then ["code","abc"], then "abc".
            int indexSearch = code.IndexOf("code=");
            if (indexSearch > 0)
            {
                // A local copy lets the null check and the call use the same delegate.
                EventHandler eAuthenticated = this.eAuthenticated;
                code = code.Substring(indexSearch, code.Length - indexSearch);
                code = code.Split(new char[] { '=' })[1];
                // With no subscriber, the code is dropped.
                if (eAuthenticated == null)
                {
                    return;
                }                
                eAuthenticated(this, new AuthorizationCodeArgs() { Code = code, OwnedBusinessEntityID = OwnedBusinessEntityID });
                return;
            }
            else 
            {
                // Only the first load without a code triggers a Refresh; IsReloaded blocks any
                // later ones.
                if (!IsReloaded)
                {                    
                    browser.Refresh();
                    IsReloaded = true;
                }

                // On denied access, the frame reloads the authorization page, then the user may
                // open password recovery in the system browser.
                if (code.StartsWith("https://jwt.io/?error=access_denied"))
                {
                    args.Frame.LoadUrl(URLAuthorization);
                    var result = MessageBox.Show("Para recuperar su contraseña es necesario realizarlo desde el navegador web ¿Desea continuar ?", "Recuperar contraseña", MessageBoxButtons.YesNo, MessageBoxIcon.Information);
                    if (result == DialogResult.Yes)
                    {
                        Process.Start("https://app.portal.example");
                    }
                }
            }
        }
    }

    
}
