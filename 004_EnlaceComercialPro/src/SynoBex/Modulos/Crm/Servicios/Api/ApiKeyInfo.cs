/*
 * Plain record of a stored API key's metadata and lifecycle, holding only a key prefix, an active
 * flag, timestamps and its scopes as a single text value.
 */
using System;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Api;

public class ApiKeyInfo
{
    public int      IdApiKey        { get; set; }
    public string   EmpresaId       { get; set; }
    public string   Nombre          { get; set; } = "";
    public string   KeyPrefix       { get; set; } = "";
    public string   Scopes          { get; set; } = "";
    public bool     Activo          { get; set; }
    public string   CreadoPor       { get; set; }
    public DateTime FechaCreacion   { get; set; }
    public DateTime? UltimoUso      { get; set; }
    public DateTime? FechaRevocacion { get; set; }
}
