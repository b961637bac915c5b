/*
 * Immutable, value-compared set of voucher search criteria, with both dates optional.
 */
using System;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

public sealed record AddFiltroComprobantes(
	string Tipo,
	string RfcEmisor,
	string RfcReceptor,
	string Folio,
	string Uuid,
	string Direccion,
	DateTime? FechaDesde,
	DateTime? FechaHasta,
	bool SoloEfos);
