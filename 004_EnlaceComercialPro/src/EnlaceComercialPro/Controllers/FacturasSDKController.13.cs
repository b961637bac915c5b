/*
 * Part of a partial API controller rooted at api/facturas-sdk that only Admin, SuperAdmin or
 * Administrador roles may call, with a RequiresModule attribute naming three module codes.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/facturas-sdk")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Combined with the class route, this maps GET
        /// api/facturas-sdk/acuse-cancelacion/{documentId}, and the last path segment is bound as
        /// documentId.
        /// </summary>
        [HttpGet("acuse-cancelacion/{documentId}")]
    }
}
