/*
 * Exercises the IMSS and SUA formatting and comparison services directly, with no controllers and
 * no database. It covers DISPMAG row layout and validation, the IDSE filing deadline, SUA import
 * rows, the SUA-versus-receipts cross-check, SUA validity periods and salary lookups, and reading
 * SUA payment forms from PDF. Baja and Sua return a fresh object on each call, so a test can
 * change one field without affecting another test. The Pdf helper builds real documents with
 * PdfPig, so CedulaSuaParser is tested on extracted text rather than on plain strings.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using SynoBex.Modulos.Personal.Servicios;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Tests.Personal;

public class PersonalImssSuaTests
{
    private const string Registro = "Y5412345106";
    private const string Nss = "12345678903"; // Luhn de 1234567890 = 3

    private static MovimientoImss Baja() => new()
    {
        RegistroPatronal = Registro, Nss = Nss, ApellidoPaterno = "PEREZ", ApellidoMaterno = "LOPEZ",
        Nombre = "JUAN", TipoMovimiento = "Baja", CausaBaja = "Renuncia voluntaria", Guia = "A1",
        Fecha = new DateTime(2026, 3, 2),
    };

    [Fact]
    public void Dispmag_baja_valida_y_renglon_de_cierre()
    {
        Assert.Empty(DispmagFormato.Validar(Baja()));
        // The closing row carries the record count and the guide at fixed offsets, each
        // left-padded with zeros.
        var cierre = DispmagFormato.RenglonCierre(3, "A1");
        Assert.Equal(DispmagFormato.Longitud, cierre.Length);
        Assert.StartsWith("*************", cierre);
        Assert.Equal("000003", cierre.Substring(56, 6));
        Assert.Equal("000A1", cierre.Substring(133, 5));
        Assert.EndsWith("9", cierre);
        Assert.Equal(3, DispmagFormato.DigitoNss("1234567890"));
    }

    [Fact]
    public void Dispmag_rechaza_nss_con_digito_malo_y_causa_desconocida()
    {
        var m = Baja();
        // The last digit is 4 while the check digit of the first ten is 3, and the leave cause is
        // unknown; Validar reports both errors, so it collects every error rather than stopping at
        // the first.
        m.Nss = "12345678904";
        m.CausaBaja = "Otra";
        var e = DispmagFormato.Validar(m);
        Assert.Contains(e, x => x.StartsWith("NSS inválido"));
        Assert.Contains("Causa de baja inválida.", e);
    }

    [Fact]
    public void Dispmag_alta_con_curp_real_y_baja_dan_renglones_de_168()
    {
        var alta = Baja();
        alta.TipoMovimiento = "Alta";
        alta.Curp = "PELJ800101HDFRPN09";
        alta.Sbc = 300m;
        Assert.Empty(DispmagFormato.Validar(alta));

        var r = DispmagFormato.Renglon(alta);
        Assert.Equal(DispmagFormato.Longitud, r.Length);
        // In an alta row, the two characters just before the guide at offset 133 hold the movement
        // type 08.
        Assert.Equal("08000A1", r.Substring(131, 7));
        Assert.Equal(DispmagFormato.Longitud, DispmagFormato.Renglon(Baja()).Length);
    }

    [Fact]
    public void Sua_curp_sin_entidad_conocida_da_la_clave_numerica_de_la_cdmx()
    {
        // A string too short to carry an entity code still yields 09 instead of failing.
        Assert.Equal("09", SuaImportFormato.DatosCurp("CORTA").estado);
    }

    [Fact]
    public void Dispmag_un_archivo_no_mezcla_tipos()
    {
        var alta = Baja();
        alta.TipoMovimiento = "Alta";
        // A baja and an alta in one file are refused with ArgumentException.
        Assert.Throws<ArgumentException>(() => DispmagFormato.Archivo(new[] { Baja(), alta }));
    }

    /// <summary>
    /// The expected day fits five working days after the Friday. Skip the weekend and the holiday
    /// Monday, count Tuesday to Friday as four, skip the next weekend, and the following Monday is
    /// the fifth.
    /// </summary>
    [Fact]
    public void Plazo_idse_salta_fin_de_semana_y_tercer_lunes_de_marzo()
    {
        // Viernes 13/03/2026; el lunes 16 es feriado (tercer lunes de marzo).
        Assert.Equal(new DateTime(2026, 3, 23), DispmagFormato.VencePlazo(new DateTime(2026, 3, 13)));
    }

    [Fact]
    public void Sua_renglon_de_movimiento_de_48_y_tipo_invalido()
    {
        // The 11-character register, the 11-digit NSS and the 2-character type fill the first 24
        // of the 48 characters.
        var r = SuaImportFormato.RenglonMovimiento(Registro, Nss, "07", new DateTime(2026, 3, 2), 512.35m);
        Assert.Equal(48, r.Length);
        Assert.StartsWith(Registro + Nss + "07", r);
        // Type 02 leaves its last seven characters as zeros, where type 07 carries the salary.
        Assert.Equal("0000000", SuaImportFormato.RenglonMovimiento(Registro, Nss, "02", new DateTime(2026, 3, 2), 512.35m)[^7..]);
        // Type 05 is not an accepted SUA movement type.
        Assert.Throws<ArgumentException>(() => SuaImportFormato.RenglonMovimiento(Registro, Nss, "05", DateTime.Today, 1m));
        // Archivo ends every row with CRLF, including the last one.
        Assert.Equal("a\r\nb\r\n", SuaImportFormato.Archivo(new[] { "a", "b" }));
    }

    /// <summary>
    /// One insured person with three type-23 movements, and a UMA start recent enough that no UMA
    /// warning is expected.
    /// </summary>
    private static SuaDatos Sua() => new()
    {
        RegistroPatronal = Registro, NombrePatron = "PATRON", Uma = 117.31m, UmaDesde = new DateTime(2026, 2, 1),
        Asegurados = { new SuaAsegurado { Nss = Nss, ApellidoPaterno = "PEREZ", ApellidoMaterno = "LOPEZ", Nombre = "JUAN",
            Sbc = 400m, FechaAlta = new DateTime(2026, 1, 5) } },
        Movimientos =
        {
            new SuaMovimiento { Nss = Nss, TipoSua = "23", Fecha = new DateTime(2026, 3, 2), Salario = 450m },
            new SuaMovimiento { Nss = Nss, TipoSua = "23", Fecha = new DateTime(2026, 3, 9), Salario = 470m },
            new SuaMovimiento { Nss = Nss, TipoSua = "23", Fecha = new DateTime(2026, 3, 11), Salario = 480m },
        },
    };

    [Fact]
    public void Cruce_sua_clasifica_coincidencia_enviado_y_sin_presentar()
    {
        var constancias = new List<MovimientoConstancia>
        {
            new() { Nss = Nss, Tipo = "7", Fecha = new DateTime(2026, 3, 2), Recepcion = new DateTime(2026, 3, 3) },
        };
        var enviados = new List<MovimientoEnviado> { new() { Nss = Nss, Tipo = "7", Fecha = new DateTime(2026, 3, 9), Lote = 77 } };

        // The day-2 movement matches the received constancia. The day-9 movement matches sent
        // batch 77 and stays pending confirmation. The day-11 movement has neither, so it is
        // unfiled, with a due date five working days on past the weekend and the holiday Monday.
        // That gives three compared, one match, and not clean.
        var r = SuaCruce.Cruzar(Sua(), constancias, new DateTime(2026, 3, 12), enviados);

        Assert.Equal(1, r.ActivosSua);
        Assert.Equal(3, r.Comparados);
        Assert.Equal(1, r.Coinciden);
        Assert.Equal(77, Assert.Single(r.PendientesConfirmar).Lote);
        var sin = Assert.Single(r.SinPresentar);
        Assert.Equal(new DateTime(2026, 3, 11), sin.Fecha);
        Assert.Equal(new DateTime(2026, 3, 19), sin.VencePlazo);
        Assert.Equal("PEREZ LOPEZ JUAN", sin.Nombre);
        Assert.False(r.Limpio);
        Assert.Empty(r.Avisos);
    }

    [Fact]
    public void Cruce_sua_sin_constancias_vivas_no_compara_y_avisa_uma_vieja()
    {
        var sua = Sua();
        sua.UmaDesde = new DateTime(2025, 2, 1);
        var rechazo = new MovimientoConstancia { Nss = Nss, Tipo = "7", Rechazado = true, Recepcion = new DateTime(2026, 3, 3) };

        // The only constancia is rejected, so no live receipt sets the start of the window: Desde
        // is null and nothing is compared. The rejection is still listed as unresolved, and the
        // year-old UMA start raises the warning.
        var r = SuaCruce.Cruzar(sua, new[] { rechazo }, new DateTime(2026, 3, 12));

        Assert.Null(r.Desde);
        Assert.Equal(0, r.Comparados);
        Assert.False(Assert.Single(r.Rechazados).Resuelto);
        Assert.Contains(r.Avisos, a => a.StartsWith("La UMA del SUA es 2025"));
        Assert.True(SuaCruce.EsActualizacionSalarioMinimo(new SuaMovimiento { TipoSua = "23", Fecha = new DateTime(2026, 1, 1) }));
    }

    [Fact]
    public void Sua_vs_emision_vigencias_dias_y_salario()
    {
        var sua = new SuaDatos
        {
            Movimientos =
            {
                new SuaMovimiento { Nss = Nss, TipoSua = "AL", Fecha = new DateTime(2026, 3, 3), Salario = 300m },
                new SuaMovimiento { Nss = Nss, TipoSua = "RE", Fecha = new DateTime(2026, 3, 10) },
                new SuaMovimiento { Nss = Nss, TipoSua = "UM", Fecha = new DateTime(2026, 3, 15), Salario = 350m },
                new SuaMovimiento { Nss = Nss, TipoSua = "BA", Fecha = new DateTime(2026, 3, 20), Dias = 0 },
            },
        };
        // The RE and UM entries don't split the period, which runs from the AL date to the BA
        // date.
        var v = Assert.Single(SuaVsEmision.Vigencias(sua, Nss));
        Assert.Equal((new DateTime(2026, 3, 3), (DateTime?)new DateTime(2026, 3, 20)), (v.Desde, v.Hasta));
        // Days 3 to 20 inclusive give 18 for March; the last two components are 0 in this case.
        Assert.Equal((18, 18, 0, 0), SuaVsEmision.Dias(sua, Nss, new DateTime(2026, 3, 1), new DateTime(2026, 3, 31), true));
        // Day 14 is before the day-15 UM entry, so the AL salary of 300 applies. On day 31 the UM
        // salary of 350 still holds after the BA, which carries no salary.
        Assert.Equal(300m, sua.SdiVigente(Nss, new DateTime(2026, 3, 14)));
        Assert.Equal(350m, sua.SdiVigente(Nss, new DateTime(2026, 3, 31)));
        // Surrounding spaces and lower case are tolerated.
        Assert.Equal("%", SuaVsEmision.TipoDescuentoSua(" pd "));
    }

    /// <summary>
    /// Writes each line as its own text run in 10-point Helvetica at x 25, starting at y 740 and
    /// moving down 20 points per line, so each line is extracted separately.
    /// </summary>
    private static byte[] Pdf(params string[] lineas)
    {
        var b = new PdfDocumentBuilder();
        var page = b.AddPage(PageSize.Letter);
        var font = b.AddStandard14Font(Standard14Font.Helvetica);
        double y = 740;
        foreach (var l in lineas) { page.AddText(l, 10, new PdfPoint(25, y), font); y -= 20; }
        return b.Build();
    }

    [Fact]
    public void Cedula_sua_lee_tipo_periodo_registro_y_total()
    {
        // The total is printed with a thousands comma and parses to 1234.50.
        var ced = CedulaSuaParser.Parse(new MemoryStream(Pdf("ESTUDIO DE RESUMEN", "PERIODO DE PAGO: 202603",
            "REGISTRO PATRONAL: " + Registro, "16 FIRMAS", "TOTAL 1,234.50")), "ema.pdf");
        Assert.Equal("EMA", ced.Tipo);
        Assert.Equal("202603", ced.Periodo);
        Assert.Equal(Registro, ced.Registro);
        Assert.Equal(1234.50, ced.TotalImpreso);
    }

    [Fact]
    public void Cedula_sua_rechaza_un_pdf_que_no_es_cedula()
    {
        // Text with none of the expected form markers makes the parser throw InvalidDataException
        // instead of returning an empty result.
        Assert.Throws<InvalidDataException>(() => CedulaSuaParser.Parse(new MemoryStream(Pdf("FACTURA 123")), "x.pdf"));
    }
}
