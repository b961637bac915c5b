using System.Globalization;
using System.Net;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// API para gestión de facturas mediante SDK Microsip.
/// </summary>
public partial class FacturasSDKController : ControllerBase
{
}
