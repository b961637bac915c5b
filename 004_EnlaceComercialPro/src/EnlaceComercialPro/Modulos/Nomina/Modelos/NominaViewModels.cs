namespace EnlaceComercialPro.Modulos.Nomina.Modelos;

/// <summary>Línea de la percepción/deducción en un recibo.</summary>
public record NominaReciboLinea(string Tipo, int Numero, string Descripcion, decimal Importe);

/// <summary>KPIs del Dashboard Nómina.</summary>
public record NominaDashKpis(int Total, int Activos, int Bajas, int Reingresos,
    decimal MasaSalarialMensual, decimal SbcPromedio, decimal SueldoDiarioPromedio,
    decimal SbcMin, decimal SbcMax, int SinSbc, int SinNss, int SinRfc);

/// <summary>Conteo de empleados por departamento.</summary>
public record NominaDeptoConteo(string Departamento, int Cantidad);
