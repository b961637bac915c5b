/*
 * The two steps EmpresasPropiasController calls: the list of own companies and the save, which
 * checks and normalises the record (PrepararAsync); the controller then posts the result to the
 * bridge, which writes it to the ERP.
 */
using System.Collections.Generic;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static partial class EmpresasPropiasServicio
{
    public static Task<IEnumerable<dynamic>> ListarAsync(string cs) => EnlaceComercialPro.Modulos.Ventas.Datos.EmpresasPropiasDatos.ListarAsync(cs);

    public static Task<Resultado> GuardarAsync(string cs, JsonElement data) => PrepararAsync(cs, data);
}
