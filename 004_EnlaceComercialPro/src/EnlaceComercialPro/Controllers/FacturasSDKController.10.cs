/*
 * Counts results in the controller by their success flag, adding each to either a success count or
 * a failure count.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using System.Text.Json;
using Microsoft.Extensions.Logging;
using Microsoft.AspNetCore.Authorization;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services.Sdk;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Helpers;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
                    /// <summary>
                    /// Each result goes into exactly one counter, so exitos plus fallos equals the
                    /// number of results seen.
                    /// </summary>
                    if (r.success) exitos++; else fallos++;
    }
}
