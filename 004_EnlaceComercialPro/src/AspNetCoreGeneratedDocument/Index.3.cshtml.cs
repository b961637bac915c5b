/*
 * Renders the table rows for the company list, one row per entry in ViewBag.Usuarios. Each row
 * holds the entry's Clave in its data-empresa attribute and shows its Nombre in the first cell.
 * The second cell holds a group of four buttons, labelled from acciones, and each button's
 * data-crud attribute holds its index. A clicked button therefore carries the action code, and its
 * row carries the company key.
 */
#pragma warning disable 1591

namespace AspNetCoreGeneratedDocument
{
    #line hidden
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/Usuarios/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed partial class Modulos_Plataforma_Views_Usuarios_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
#line (6,12)-(6,18) 21 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\Index.cshtml"
object

#line default
#line hidden
#nullable disable
    >
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line (1,2)-(4,1) 6 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\Index.cshtml"

    // The order of this array fixes the action codes written to data-crud: Ver is 0, Nuevo 1,
    // Editar 2 and Borrar 3. Reordering or inserting entries changes what each code means.
    string[] acciones = ["Ver", "Nuevo", "Editar", "Borrar"];

#line default
#line hidden
#nullable disable
#nullable restore
#line (9,1)-(22,62) 1 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\Index.cshtml"
 // If ViewBag.Usuarios is missing or is not an IEnumerable<SynoBex.Services.Tablero>, the as cast
 // gives null. The empty-collection fallback then renders no rows instead of throwing.
 foreach (var usuario in ViewBag.Usuarios as IEnumerable<SynoBex.Services.Tablero> ?? [])
{
            WriteLiteral("    <tr data-empresa=\"");
            Write(usuario.Clave);
            WriteLiteral("\">\r\n        <td class=\"ps-4 fw-bold text-dark\">");
            Write(usuario.Nombre);
            WriteLiteral("</td>\r\n        <td class=\"text-center\">\r\n            <div class=\"btn-group shadow-sm rounded-pill bg-white border overflow-hidden\">\r\n");
                for (int i = 0; i < acciones.Length; i++)
                {
                    WriteLiteral("                    <button class=\"btn btn-sm btn-light px-3 border-0 fw-bold crud-action\" data-crud=\"");
                    // The index is written here, not the label, so the Editar button gets
                    // data-crud="2".
                    Write(i);
                    WriteLiteral("\">");
                    Write(acciones[i]);
                    WriteLiteral("</button>\r\n");
                }
            WriteLiteral("            </div>\r\n        </td>\r\n    </tr>\r\n");
}

#line default
#line hidden
#nullable disable
        }
        #pragma warning restore 1998
    }
}
#pragma warning restore 1591
