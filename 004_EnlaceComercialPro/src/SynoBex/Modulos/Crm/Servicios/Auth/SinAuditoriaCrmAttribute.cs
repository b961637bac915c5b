using System;
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>
/// Marca una action o un controlador para excluirlo de la auditoria de accesos CRM.
/// </summary>
[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, Inherited = true)]
public sealed class SinAuditoriaCrmAttribute : Attribute { }
