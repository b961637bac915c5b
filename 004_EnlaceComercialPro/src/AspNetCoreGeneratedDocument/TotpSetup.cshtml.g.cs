#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Account_TotpSetup), @"mvc.1.0.view", @"/Views/Account/TotpSetup.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #nullable restore
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Account/TotpSetup.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Account_TotpSetup : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            ViewData["Title"] = "Activar 2FA";
            
            #nullable restore
#line 2 "/Views/Account/TotpSetup.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    string usuario = ViewBag.Usuario ?? "";
    string secret = ViewBag.Secret ?? "";
    string qrPngBase64 = ViewBag.QrPngBase64 ?? "";
    string[] backupCodes = ViewBag.BackupCodes ?? new string[0];
    bool reusingSetup = ViewBag.ReusingSetup ?? false;
    string errorMessage = ViewBag.ErrorMessage as string;

#line default
#line hidden
#nullable disable

            WriteLiteral("\n<style>\n    .setup-card {\n        background: #fff;\n        border-radius: 12px;\n        box-shadow: 0 4px 16px rgba(0,0,0,.08);\n        padding: 2rem;\n        max-width: 820px;\n        margin: 2rem auto;\n    }\n    .qr-img {\n        display: block;\n        margin: 1rem auto;\n        max-width: 240px;\n        border: 8px solid #fff;\n        border-radius: 8px;\n        box-shadow: 0 4px 12px rgba(0,0,0,.1);\n    }\n    .secret-box {\n        font-family: \'Courier New\', monospace;\n        background: #f1f5f9;\n        padding: .75rem 1rem;\n        border-radius: 6px;\n        font-size: 1.1rem;\n        letter-spacing: 2px;\n        word-break: break-all;\n        user-select: all;\n        cursor: text;\n    }\n    .backup-grid {\n        display: grid;\n        grid-template-columns: repeat(2, 1fr);\n        gap: .5rem;\n        background: #fefce8;\n        border: 1px dashed #facc15;\n        padding: 1rem;\n        border-radius: 8px;\n    }\n    .backup-grid code {\n        font-size: 1rem;\n        padding: .35rem .5rem;\n    ");
            WriteLiteral(@"    background: #fff;
        border-radius: 4px;
        text-align: center;
        user-select: all;
    }
    .step-num {
        display: inline-flex;
        width: 28px;
        height: 28px;
        background: #2563eb;
        color: #fff;
        border-radius: 50%;
        align-items: center;
        justify-content: center;
        font-weight: bold;
        margin-right: .5rem;
    }
    .codigo-confirm {
        font-size: 1.4rem;
        text-align: center;
        letter-spacing: 6px;
        font-family: 'Courier New', monospace;
    }
</style>

<div class=""setup-card"">
    <div class=""d-flex align-items-center mb-4"">
        <i class=""bi bi-shield-plus text-primary"" style=""font-size: 2rem;""></i>
        <div class=""ms-3"">
            <h4 class=""mb-0 fw-bold"">Activar 2FA en tu cuenta</h4>
            <small class=""text-muted"">");
#nullable restore
#line 59 "/Views/Account/TotpSetup.cshtml"
                              Write(usuario);

#line default
#line hidden
#nullable disable
            WriteLiteral("</small>\n        </div>\n    </div>\n\n");
#nullable restore
#line 63 "/Views/Account/TotpSetup.cshtml"
     if (!string.IsNullOrEmpty(errorMessage))
    {

#line default
#line hidden
#nullable disable
            WriteLiteral("        <div class=\"alert alert-danger small\"><i class=\"bi bi-exclamation-triangle me-1\"></i>");
#nullable restore
#line 65 "/Views/Account/TotpSetup.cshtml"
                                                                                                           Write(errorMessage);

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\n");
#nullable restore
#line 66 "/Views/Account/TotpSetup.cshtml"
    }

#line default
#line hidden
#nullable disable

#nullable restore
#line 67 "/Views/Account/TotpSetup.cshtml"
     if (reusingSetup)
    {

#line default
#line hidden
#nullable disable
            WriteLiteral("        <div class=\"alert alert-info small\">\n            <i class=\"bi bi-info-circle me-1\"></i>\n            <strong>Setup pendiente reanudado.</strong> El QR y secret son los mismos que se generaron antes\n            (no escanees de nuevo si tu app ya tiene la entrada). Si necesitas regenerar todo desde cero\n            (perdiste tus codigos de respaldo, por ejemplo),\n            <a href=\"/Account/Totp/Setup?reset=true\" class=\"text-danger fw-bold\">click aqui para resetear</a>.\n            Codigos de respaldo NO se vuelven a mostrar (los recibiste en el setup inicial).\n        </div>\n");
#nullable restore
#line 74 "/Views/Account/TotpSetup.cshtml"
    }

#line default
#line hidden
#nullable disable

            WriteLiteral(@"
    <!-- PASO 1: Escanear QR -->
    <h6 class=""mt-3""><span class=""step-num"">1</span>Escanea el codigo QR con tu app autenticadora</h6>
    <p class=""small text-muted ms-4"">
        Apps compatibles: Google Authenticator, Authy, 1Password, Microsoft Authenticator, Bitwarden.
    </p>
    <img class=""qr-img""");
            BeginWriteAttribute("src", " src=\"", 3435, "\"", 3475, 2);
            WriteAttributeValue("", 3441, "data:image/png;base64,", 3441, 22, true);
#nullable restore
#line 80 "/Views/Account/TotpSetup.cshtml"
WriteAttributeValue("", 3463, qrPngBase64, 3463, 12, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" alt=\"QR 2FA\" />\n\n    <details class=\"ms-4 mt-2\">\n        <summary class=\"small text-primary\" style=\"cursor:pointer;\">No puedes escanear? Usa el secret manual</summary>\n        <div class=\"mt-2\">\n            <div class=\"secret-box\">");
#nullable restore
#line 84 "/Views/Account/TotpSetup.cshtml"
                               Write(secret);

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\n            <small class=\"text-muted\">Copia este codigo y pegalo en tu app autenticadora (opcion \"Ingresar manualmente\").</small>\n        </div>\n    </details>\n\n    <!-- PASO 2: Backup codes -->\n");
#nullable restore
#line 89 "/Views/Account/TotpSetup.cshtml"
     if (backupCodes != null && backupCodes.Length > 0)
    {

#line default
#line hidden
#nullable disable
            WriteLiteral("        <h6 class=\"mt-4\"><span class=\"step-num\">2</span>Guarda tus 10 codigos de respaldo</h6>\n        <p class=\"small text-muted ms-4\">\n            Cada codigo se puede usar UNA sola vez. Si pierdes tu telefono, usalos para entrar.\n            <strong>Guardalos en un gestor de passwords o imprimelos y guardalos seguro.</strong>\n            No los volveras a ver despues de esta pantalla.\n        </p>\n        <div class=\"backup-grid\">\n");
#nullable restore
#line 96 "/Views/Account/TotpSetup.cshtml"
             foreach (var c in backupCodes)
            {

#line default
#line hidden
#nullable disable
            WriteLiteral("                <code>");
#nullable restore
#line 97 "/Views/Account/TotpSetup.cshtml"
                 Write(c);

#line default
#line hidden
#nullable disable
            WriteLiteral("</code>\n");
#nullable restore
#line 98 "/Views/Account/TotpSetup.cshtml"
            }

#line default
#line hidden
#nullable disable
            WriteLiteral("        </div>\n        <div class=\"d-flex gap-2 mt-2\">\n            <button type=\"button\" class=\"btn btn-sm btn-outline-secondary\" onclick=\"copiarBackup()\">\n                <i class=\"bi bi-clipboard me-1\"></i>Copiar al portapapeles\n            </button>\n            <button type=\"button\" class=\"btn btn-sm btn-outline-secondary\" onclick=\"window.print()\">\n                <i class=\"bi bi-printer me-1\"></i>Imprimir\n            </button>\n        </div>\n");
#nullable restore
#line 106 "/Views/Account/TotpSetup.cshtml"
    }
    else
    {

#line default
#line hidden
#nullable disable
            WriteLiteral("        <h6 class=\"mt-4\"><span class=\"step-num\">2</span>Codigos de respaldo ya entregados</h6>\n        <p class=\"small text-muted ms-4\">\n            Los 10 codigos de respaldo fueron mostrados en el setup inicial. Si no los guardaste,\n            <a href=\"/Account/Totp/Setup?reset=true\" class=\"text-danger fw-bold\">resetea el setup</a>\n            para regenerar todo (esto invalidara el QR ya escaneado).\n        </p>\n");
#nullable restore
#line 113 "/Views/Account/TotpSetup.cshtml"
    }

#line default
#line hidden
#nullable disable

            WriteLiteral(@"
    <!-- PASO 3: Confirmar -->
    <h6 class=""mt-4""><span class=""step-num"">3</span>Confirma con el primer codigo TOTP de tu app</h6>
    <p class=""small text-muted ms-4"">
        Ingresa el codigo de 6 digitos que tu app esta mostrando AHORA. Si es valido, 2FA queda activado.
    </p>

    <form method=""post"" action=""/Account/Totp/Setup/Confirm"">
        ");
#nullable restore
#line 121 "/Views/Account/TotpSetup.cshtml"
   Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
        <div class=""row g-2 align-items-end ms-4"">
            <div class=""col-sm-5"">
                <input type=""text"" name=""codigo"" maxlength=""6"" pattern=""\d{6}"" inputmode=""numeric""
                       class=""form-control codigo-confirm"" placeholder=""000000""
                       autocomplete=""off"" autofocus required>
            </div>
            <div class=""col-sm-4"">
                <button type=""submit"" class=""btn btn-success w-100"">
                    <i class=""bi bi-shield-check me-1""></i> Confirmar y activar
                </button>
            </div>
            <div class=""col-sm-3"">
                <a href=""/Account/Security"" class=""btn btn-outline-secondary w-100"">Cancelar</a>
            </div>
        </div>
    </form>
</div>

<script>
    function copiarBackup() {
        const codes = Array.from(document.querySelectorAll('.backup-grid code')).map(c => c.textContent.trim()).join('\n');
        const header = 'EnlaceComercialPro 2FA Backup Codes\nUsuario: ");
#nullable restore
#line 143 "/Views/Account/TotpSetup.cshtml"
                                                                                                  Write(usuario);

#line default
#line hidden
#nullable disable
            WriteLiteral(@"\nGenerados: ' + new Date().toLocaleString() + '\n\n';
        navigator.clipboard.writeText(header + codes).then(() => {
            alert('Los 10 codigos de respaldo fueron copiados al portapapeles.');
        });
    }
</script>
");
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
