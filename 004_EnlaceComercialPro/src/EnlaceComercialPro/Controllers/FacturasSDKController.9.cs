using System.Text;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // ═══════════ CANCELAR — POST /api/facturas-sdk/cancelar ═══════════
        //   body: { "documentId": 370, "motivo": "02", "sustitucion": "" }
        //   02 = Comprobantes emitidos con errores sin relación
        //   01 = Errores con relación (requiere UUID sustituto)
    }
}
