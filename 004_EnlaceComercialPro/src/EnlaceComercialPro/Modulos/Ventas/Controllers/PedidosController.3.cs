using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Ecommerce.Services;
using EnlaceComercialPro.Modulos.Ventas.Repositories;
using EnlaceComercialPro.Permissions.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Google;
using EnlaceSuite.Shared.Modulos.Ecommerce.DTOs;
using EnlaceSuite.Shared.Modulos.Fiscal.DTOs;
using EnlaceSuite.Shared.Modulos.Ventas.DTOs;
using MailKit.Net.Smtp;
using MailKit.Security;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MimeKit;
using MimeKit.Utils;
using static EnlaceComercialPro.Services.FacturaCPService;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class PedidosController : ControllerBase
{
}
