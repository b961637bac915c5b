using EnlaceComercialPro.Services;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Controllers;

public partial class FacturasSDKController : ControllerBase
{
}
