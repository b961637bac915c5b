using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
    }
}
