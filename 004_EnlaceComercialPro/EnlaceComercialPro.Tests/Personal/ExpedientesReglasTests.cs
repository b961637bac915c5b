/*
 * Tests the expediente rules: which pending items a record shows, what a mobile-app alta or baja
 * must carry, and the phone and CLABE checks for change requests.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using SynoBex.Modulos.Personal.Servicios;
using SolicitudCambioReglas = SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesReglasTests
{
    [Fact]
    public void Expediente_activo_sin_turno_ni_centro_y_sin_documentos_tiene_pendientes()
    {
        // Two document types present, three pending requests, and both turnos and centros enabled
        // in the schema, so all three items appear, in this order.
        var f = new ExpedienteFila { Id = 1, Activo = true, DocTipos = "curp, kardex", SolicitudesPendientes = 3 };
        var s = new EsquemaExpedientes { Turnos = true, Centros = true };

        var p = ExpedienteReglas.PorAtender(f, s);

        Assert.Equal(new[] { "Solicitudes pendientes", "Sin turno ni centro", "Expediente incompleto" }, p.Select(x => x.Clave));
        Assert.Equal("Faltan 3 (vacaciones, calendario o soporte).", p[0].Texto);
        // With two documents present, 9 are reported as missing.
        Assert.Equal("Faltan 9 documentos", p[2].Texto);
        // An inactive record has nothing to attend, even with the same schema.
        Assert.Empty(ExpedienteReglas.PorAtender(new ExpedienteFila { Activo = false }, s));
    }

    [Fact]
    public void Alta_desde_la_app_pide_nss_nombre_ingreso_y_salario()
    {
        // An empty DTO lacks four required fields; filling NSS, surname and name, ingreso and SDI
        // clears them all.
        Assert.Equal(4, ReglasMovilPersonal.FaltanParaAlta(new ExpedienteDto()).Count);
        Assert.Empty(ReglasMovilPersonal.FaltanParaAlta(new ExpedienteDto
        {
            Nss = "12345678903", ApellidoPaterno = "PEREZ", Nombre = "JUAN", FechaIngreso = DateTime.Today, Sdi = 300m,
        }));
    }

    [Fact]
    public void Baja_desde_la_app_a_lo_mas_30_dias_adelante_y_con_causa()
    {
        var hoy = new DateTime(2026, 3, 10);
        // Exactly 30 days ahead is allowed and 31 is not; a cause made only of spaces counts as
        // missing.
        Assert.Null(ReglasMovilPersonal.ValidarBaja(new MovilBajaReq { Fecha = hoy.AddDays(30), Causa = "Renuncia" }, hoy));
        Assert.Equal("La fecha no puede ser posterior a 30 días a partir de hoy.",
            ReglasMovilPersonal.ValidarBaja(new MovilBajaReq { Fecha = hoy.AddDays(31), Causa = "Renuncia" }, hoy));
        Assert.Equal("Captura por qué se dio de baja.", ReglasMovilPersonal.ValidarBaja(new MovilBajaReq { Fecha = hoy, Causa = "  " }, hoy));
    }

    [Fact]
    public void Cambio_de_datos_telefono_a_diez_digitos_y_clabe_con_digito()
    {
        // Separators and prefixes are dropped until ten digits remain, here the last ten; too few
        // digits give null.
        Assert.Equal("5512345678", SolicitudCambioReglas.Diez("+52 1 55 1234 5678"));
        Assert.Null(SolicitudCambioReglas.Diez("12345"));
        // 002 180 0000 0000 0000 + dígito: suma ponderada 3-7-1 de los 17 primeros.
        const string clabe17 = "00218000000000000";
        // Each digit times its weight is taken mod 10 before summing. Here the products give
        // 0+0+2+3+6 = 11, so the check digit is (10 − 1) mod 10 = 9.
        var suma = clabe17.Select((c, i) => (c - '0') * new[] { 3, 7, 1 }[i % 3] % 10).Sum();
        var clabe = clabe17 + (10 - suma % 10) % 10;
        Assert.True(SolicitudCambioReglas.ClabeValida(clabe));
        // Adding one to the correct check digit, mod 10, guarantees the wrong CLABE differs only
        // in its last digit.
        Assert.False(SolicitudCambioReglas.ClabeValida(clabe17 + (((10 - suma % 10) % 10) + 1) % 10));
        Assert.Equal("Banamex", SolicitudCambioReglas.Banco(clabe));
    }
}
