using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/facturas-sdk")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [Filters.RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Envia la factura timbrada (CFDi) por correo electronico al receptor.
        /// Lee XML y PDF generado del filesystem BriteVex o storage local.
        /// </summary>
    }
}
