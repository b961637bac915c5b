/*
 * Serves the invoicing screens from one partial controller, built on the class members
 * _connectionString, _logger and the helpers GetCatalogoJsonCacheadoAsync,
 * GetResyncContadoresAsync, GetCurrentUserDbNameAsync and ResyncPolizaInternalAsync. The catalogue
 * action runs one large multi-statement SQL batch, turns every result set into a list, reshapes
 * the country rows in memory, and returns the whole object as raw JSON through the caching helper.
 * The counter action hands a fresh connection to the counter helper and wraps its result. The two
 * resync actions share one flow: open a connection, and for any caller without the SUPERADMIN or
 * CLIENTE_TECNICO role resolve that caller's database user and restrict work to quotes they
 * created. They then pass each quote id, with an eight-character correlation id used in every log
 * line, to ResyncPolizaInternalAsync on that same connection. Failures are logged in full, but
 * clients receive only a generic message with status 500.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;
using System;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Caching.Memory;
using Dapper;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {

        /// <summary>
        /// Returns the lookup catalogue as a single JSON object whose keys are the property names
        /// of the anonymous object built below.
        /// </summary>
        [HttpGet("catalogo")]
        public async Task<IActionResult> GetCatalogo()
        {
                // The key "v3-sdk" and a delegate go to GetCatalogoJsonCacheadoAsync, and whatever
                // string it returns is what this action sends. The delegate, which does all the
                // database work, runs only when that helper calls it. No user filter is applied
                // anywhere in the delegate, and the key has no user part, so every caller gets the
                // same catalogue. There is no try/catch in this action, so an exception from the
                // batch or the reads propagates out of it.
                string res = await GetCatalogoJsonCacheadoAsync("v3-sdk", async () =>
                {
                    // The connection lives only as long as the delegate. Because multi is declared
                    // later, it is disposed first, and only then is the connection closed, after
                    // every result set has been read.
                    using var connection = new SqlConnection(_connectionString);
                    // Opened explicitly so that the whole batch and all following ReadAsync calls
                    // run on one open connection.
                    await connection.OpenAsync();

                    // Lectura en múltiples conjuntos (Dapper QueryMultipleAsync con closure)
                    using var multi = await connection.QueryMultipleAsync(
                        @"SELECT tpv_id AS id, tpv_relativa AS nombre FROM dbo.TGTIPOVEN ORDER BY tpv_relativa;
                          SELECT cob_id AS id, cob_relativa AS nombre FROM dbo.TGCOBROS ORDER BY cob_relativa;
                          SELECT fpg_id AS id, fpg_relativa AS nombre FROM dbo.TGFORMASPAGOS ORDER BY fpg_relativa;
                          SELECT cli_id AS id, cli_relativa AS nombre FROM dbo.TGCLIENTES ORDER BY cli_relativa;
                          SELECT agg_id AS id, agg_relativa AS nombre FROM dbo.TGAGENTES ORDER BY agg_relativa;
                          SELECT cta_id AS id, cta_codigo AS codigo, cta_relativa AS relativa, cta_mayor AS mayor, cta_titulo AS titulo FROM dbo.TLCENTROS ORDER BY cta_codigo;
                          SELECT mon_id AS id, mon_codigo AS codigo, mon_relativa AS descripcion, CAST(CASE WHEN mon_relativa LIKE '%Euro%' OR mon_relativa LIKE '%EUR%' THEN 1 ELSE 0 END AS bit) AS esEuro FROM dbo.TGMONEDAS ORDER BY mon_relativa;
                          SELECT dpt_id AS id, dpt_nombre AS descripcion, dpt_numtrab AS codigo FROM dbo.NMDEPARTAMENTOS ORDER BY dpt_nombre;
                          SELECT ent_id AS id, ent_nombre AS descripcion, ent_cnmobligatorio AS cnmObligatorio
                            FROM dbo.CONTENIDOMATRIZ
                            WHERE ent_id IN (10, 13, 14, 15, 19, 20)
                              AND ent_nombre NOT LIKE 'Tarea'
                            ORDER BY ent_id;
                          SELECT prj_id AS id, prj_codigo AS codigo, prj_relativa AS descripcion FROM dbo.TLPROYECTO ORDER BY prj_codigo;
                          SELECT cnm_id AS id, cnm_nombre AS descripcion FROM dbo.CONTENIDOMATRIZ WHERE cnm_id IN (23,25,26,27,28,29,31,33,36) ORDER BY cnm_id;
                          SELECT cdc_id AS id, cdc_nombre AS nombre, ISNULL(cdc_plazo, 0) AS plazo,
                                 ISNULL((SELECT TOP 1 ind_nombre FROM dbo.INDICADORES WHERE ind_id = cdc_indicador),'DF') AS indicador,
                                 ISNULL(cdc_cnmfrom,36) AS cnmFrom, ISNULL(cdc_matodo,'DF') AS matodo
                          FROM dbo.CNTCODIGOVENCIMIENTO WHERE ISNULL(cdc_anulado,0)=0 ORDER BY cdc_nombre;
                          SELECT pai_id AS id, pai_alfanumerico AS alfanumerico, pai_nombre AS nombre, pai_telefono AS telefono,
                                 ISNULL(pai_cnmcampoiban,23) AS cnmExtracomunitario,
                                 ISNULL(pai_cnmisocampomoneda,26) AS cnmIsoMoneda,
                                 ISNULL(pai_cnmmintercomunitaria,25) AS cnmIntercomunitario,
                                 ISNULL(pai_cnmnif340onlyf,27) AS cnmOpEuropeas,
                                 ISNULL(pai_cnmcampocta,28) AS cnmCampoCta,
                                 CAST(0 AS INT) AS esResidente
                          FROM dbo.PAIS ORDER BY pai_nombre;
                          SELECT ptv_id AS id, ptv_nombre AS nombre FROM dbo.TGPROVEEDORES ORDER BY ptv_nombre;
                          SELECT rpr_id AS id, rpr_relativa AS nombre FROM dbo.CENTROSTRABAJO ORDER BY rpr_relativa;
                          SELECT cdp_id AS id, cdp_nombre AS nombre FROM dbo.TGDELEGACION ORDER BY cdp_nombre;
                          SELECT cmp_id AS id, cmp_nombre AS nombre FROM dbo.GTCOMPARTIMIENTO ORDER BY cmp_nombre;
                          SELECT aif_id AS id, DEVEREFEXTERNA_BASE AS refManual, DEVEFECHAASIENTO AS fecha FROM dbo.v_alm_albaran_referencia ORDER BY aif_id;
                          SELECT pgs_id AS id, pgs_periodopos AS periodo FROM dbo.CSDIARIO WHERE pgs_cerrado = 0 ORDER BY pgs_periodopos;
                          SELECT rmt_idcodigo AS id, rmt_idcodigo AS titulo, rmt_definformatotexto AS texto FROM dbo.textosfijos WHERE rmt_definformatotexto IS NOT NULL AND rmt_definformatotexto <> '' ORDER BY rmt_definformatotexto;
                          SELECT her_id AS id, her_nombre AS descripcion, her_tipoareadescripcion AS tipo FROM dbo.TGHERRAMIENTA WHERE her_editable <> 'N' ORDER BY her_nombre;
                          SELECT reg_id AS id, reg_nif AS nif, reg_nombre AS nombre FROM dbo.REGIONFISCAL ORDER BY reg_nombre;
                          SELECT tip_id AS id, tip_nombre AS nombre, ISNULL(tip_retencion,0) AS retencion, ISNULL(tip_iva,0) AS iva FROM dbo.TIPOSIVA ORDER BY tip_iva, tip_nombre;
                          SELECT CAST(3 AS INT) AS id, 'Relativa' AS descripcion UNION ALL SELECT CAST(0 AS INT) AS id, 'NIF' AS descripcion UNION ALL SELECT CAST(28 AS INT) AS id, 'Solo socios que pagan mas de 1000€/anuales' AS descripcion;
                          SELECT * FROM (VALUES
                            ('1.15-2.06'),
                            ('2.06-2.10'),
                            ('3.10-4.17'),
                            ('5.31-8.29'),
                            ('11.10-13.29'),
                            ('14.18-15.19'),
                            ('16.10-18.12'),
                            ('19.11'),
                            ('20.14-20.30'),
                            ('22.11-22.20'),
                            ('23.10-23.19'),
                            ('24.10-24.54'),
                            ('25.11-25.93'),
                            ('26.11-26.80'),
                            ('27.11-27.90'),
                            ('28.11-28.30'),
                            ('29.10-29.54'),
                            ('30.11-30.99'),
                            ('31.01-31.09'),
                            ('32.11-32.99')
                          ) AS VALS(clasificacion)
                          SELECT DISTINCT FMV_TIPOFACTURA AS tipoFactura FROM dbo.CFACTURASMETA WHERE FMV_TIPOFACTURA IS NOT NULL AND FMV_TIPOFACTURA <> '' ORDER BY FMV_TIPOFACTURA;
                          SELECT * FROM (VALUES
                            (1,'ES_01_ACCESIBLE_PROVEEDOR','E-factura accesible por el proveedor (emitida en SII)'),
                            (2,'ES_02_DESDE_CONVERTIDOR','E-factura accesible por el proveedor - Convertida desde XML/legible por EDI (no emitida en SII)'),
                            (3,'ES_03_IMAGEN_ESTRUCTURADA','E-factura accesible por el proveedor - Convertida desde imagen (no emitida en SII)'),
                            (4,'ES_04_CEF_CONST_YAPROXI_MED_FRANCES','Factura conforme a la adherencia de e-facturación (CEF), Construcción o Aproximación con más de 35h/mes'),
                            (5,'ES_05_CEF_CONST_YAPROXI_MENOS5H_MAS35H','Factura conforme a la adherencia de e-facturación (CEF), Construcción o Aproximación Medio Francés [4-35]h/mes'),
                            (6,'ES_06_CEF_CONST_YAPROXI_MENOS_5H','Factura conforme a la adherencia de e-facturación (CEF), Construcción o Aproximación Menos de 4h/mes'),
                            (9,'ES_99_OTRAS','Otras'),
                            (10,'FP01-TD01-ACCESIBLE-PROVEEDOR','E-factura accesible por el proveedor (emitida en FACe)'),
                            (11,'FP01-TD02-CONFORME-CEF-20242025-PROVEEDOR','E-factura accesible por el proveedor - Convertida desde EDI/XML (no emitida en FACe)'),
                            (12,'FP01-TD03-CONFORME-CEF-2026-OBLIGATORIO','E-factura accesible por el proveedor - Convertida desde imagen (no emitida en FACe)')
                          ) AS VALS(id, codigo, descripcion)
                          SELECT DISTINCT FMV_TIPORECTIFICATIVA AS tipoRectificativa FROM dbo.CFACTURASMETA WHERE FMV_TIPORECTIFICATIVA IS NOT NULL AND FMV_TIPORECTIFICATIVA <> '' ORDER BY FMV_TIPORECTIFICATIVA;
                          SELECT PRO_ID AS id, PRO_NOMBRE AS nombre, ISNULL(PRO_CODIGO,'') AS codigo, ISNULL(PRO_IMPUESTO1,10) AS imp1, ISNULL(PRO_IMPUESTO2,21) AS imp2 FROM dbo.PRODUCTO ORDER BY PRO_NOMBRE;
                          SELECT MET_ID AS id, MET_RELATIVA AS descripcion FROM dbo.METODOS ORDER BY MET_RELATIVA;
                          SELECT FMV_ID AS id, FMV_TIPOFACTURA AS tipoFactura, FMV_TIPORECTIFICATIVA AS tipoRectificativa, FMV_HORA AS hora, FMV_IDIOMADOCUMENTO AS idiomaDocumento,
                                 FMV_CLASIFICACIONOPERACION AS clasificacionOperacion, FMV_DESCRIPCIONOPERACION AS descripcionOperacion, FMV_CODIGOPROYECTOFACTURACION AS idProyecto,
                                 FMV_DATOSPAGOPERFE AS datosPago, FMV_METODOPAGO AS metodoPago
                          FROM dbo.CFACTURASMETA ORDER BY FMV_ID;
                          SELECT tra_id AS id, tra_relativa AS nombre FROM dbo.TIPOSRETENCION ORDER BY tra_relativa;
                          SELECT mtt_id AS id, mtt_nombre AS nombre FROM dbo.MATRICULAS ORDER BY mtt_nombre;
                          SELECT dro_id AS id, dro_nombre AS nombre FROM dbo.NMCLAVERETENCIONDROP ORDER BY dro_nombre;
                          SELECT ent_id AS id, ent_nombre AS nombre, ent_enlace AS enlace FROM dbo.CONTENIDOMATRIZ WHERE ent_id IN (57, 179) ORDER BY ent_id;
                          SELECT rws_codigo AS id, rws_relativa AS descripcion FROM dbo.txprovincia ORDER BY rws_codigo;
                          SELECT atv_id AS id, cast(atv_numero as varchar)+' - '+atv_nombre AS numeroNombre, atv_relativa AS relativa,  atv_nombre AS nombre  FROM dbo.CNTATVIABLE71 ORDER BY atv_numero;
                          SELECT * FROM (VALUES
                            (1,'Oficina Principal'),
                            (4,'Sucursal'),
                            (3,'Cliente')
                          ) AS VALS(id, descripcion);
                          SELECT * FROM (VALUES
                            (1,'Regimen general'),
                            (20,'Exportación'),
                            (17,'Op.IGIC'),
                            (18,'Op.IPSI'),
                            (19,'Op.IRPF'),
                            (2,'Exento'),
                            (7,'Inversión del sujeto pasivo'),
                            (6,'OSS-IOSS'),
                            (5,'Régimen Especial del Criterio de Caja')
                          ) AS VALS(id, relativa);
                          SELECT * FROM (VALUES
                            (1,'P01','Operación exenta por Imposición'), (2,'P02','Operación exenta por no imposición'),
                            (3,'P05','Operación exenta por inmueble conversor'), (4,'P06','Operación exenta por exportaciones'),
                            (5,'P07','Operación exenta por régimen especial'), (6,'P08','Operación exenta por facturación desde establecimiento permanente fiscalidad extranjera'),
                            (7,'P09','Operación exenta por entregas directas Regimen mixto'), (8,'P10','Operación exenta por entregas en consignación Régimen mixto'),
                            (9,'P11','Operación exenta por adquisición confeccionadas por quienes no las produjeron Régimen mixto'), (10,'P14','Operación exenta por TAI excluido Régimen mixto'),
                            (11,'P15','Operación exenta por Entregas a exentos Régimen mixto'), (12,'P16','Operación exenta por Entregas de libros / periódicos / revistas Régimen mixto'),
                            (13,'P17','Operación exenta por TAI excluido Túneles Aerodinamicos'),
                            (17,'S01','Inversión del sujeto pasivo por venta de oro (por ley)'),
                            (18,'S02','Inversión del sujeto pasivo por venta de oro (K.G.)'),
                            (19,'V01','Operaciones sujetas al IVA por cobro a cuenta en entidades de previsión'),
                            (20,'V02','Operaciones sujetas por cobro a cuenta con exceso en IVA de caja'),
                            (21,'V03','Operaciones sujetas por cobro a cuenta con exceso en IVA de caja en efectivo'),
                            (22,'V04','Operaciones sujetas por cobro a cuenta con cuota repercutida en el IVA de caja'),
                            (23,'V05','Operaciones sujetas a IVA por cobro a cuenta en efectivo con caja de IVA'),
                            (24,'Q01','Operaciones sujetas al IVA en caso cobro antes de devengo en la entrega de oro'),
                            (14,'S04','Inversión del sujeto pasivo por sevicios DORADO'),
                            (15,'S05','Inversión del sujeto pasivo por sevicios SUJETOS A IVA POR LA AIEAT'),
                            (16,'S06','Inversión del sujeto pasivo por ventas de criptomonedas'),
                            (25,'I01','Exenta P05. Entregas de bienes y prestaciones de servicios no sujetas por reglas de localización, artículo 69.1.A), 69.1.B) y 70.1.1º Ley IVA'),
                            (26,'I02','No sujeta por reglas de localización según los artículos 69.1.B), 69.1.C) y 70.1.2º Ley del IVA'),
                            (27,'I03','Exenta P06. Entregas y prestaciones de servicios no sujetas por reglas de localización, artículo 69.1.A) y 70.1.1º de la Ley IVA'),
                            (28,'I04','No sujetas a)artículo 7-8 de la Ley del IVA; b)Art. 14 Ley del IVA; c)Art. 69 Ley IVA del Territorio Historico Gipuzkoa')
                          ) AS VALS(id, codigo, descripcion)
                          SELECT ent_nombre FROM dbo.CONTENIDOMATRIZ WHERE ent_id = 50;
                          SELECT FMV_TIPOEMISION AS tipoEmision FROM dbo.CFACTURASMETA WHERE FMV_TIPOEMISION IS NOT NULL AND FMV_TIPOEMISION <> '' ORDER BY FMV_TIPOEMISION;
                          SELECT * FROM (VALUES
                            ('06','Transferencia'), ('13','Earmarked credit'), ('14','Transferencia SEPA'), ('04','Domiciliación bancaria'),
                            ('15','Domiciliación bancaria SEPA'), ('05','Adeudo en cuenta'), ('28','Tarjeta bancaria'), ('11','Contado / Metalico'),
                            ('19','Letra aceptada'), ('12','Conforme/talón'), ('16','Efecto'), ('18','Recibo'), ('08','Efecto avalado'),
                            ('09','Factura de crédito'), ('10','Al cobro'), ('17','Cheque de plaza'), ('03','Giro Postal'), ('07','Acreditación en cta. Corriente'),
                            ('26','Compensación'), ('25','Pagaré'), ('27','Cheque bancario'), ('20','Descuentos – disponibles'), ('21','Certificación / abono’ Anticipos‘'),
                            ('22','Cheque al portador'), ('29','Cheque conformado'), ('30','Pago anticipado'), ('31','Disponible en efectivo'), ('32','Cheque nominativo'),
                            ('33','Amortización de base imponible'), ('34','Pago en especie'), ('1','Al contado'), ('2','Aplazado'), ('3','Periódico'), ('9','Otros')
                          ) AS VALS(id, descripcion)
                          SELECT * FROM (VALUES
                            ('01','Factura ordinaria completa'), ('02','Factura ordinaria abreviada'), ('03','Factura ordinaria simple'),
                            ('R1','Factura por error fundado en derecho'), ('R2','Factura por cambio de base imponible'), ('R3','Factura por incobrables'),
                            ('R4','Factura rectificativa generica'), ('R5','Factura rectifiva en factura simplificada'), ('F1','Factura emitida en sustitucion de factura simplificada')
                          ) AS VALS(id, descripcion)
                          SELECT * FROM (VALUES
                            (1,'L1: Factura sin errores'), (2,'L2: Facuras rechazadas o en proceso de revision'), (3,'L3: Administracion bloquea el envio de facturas'),
                            (4,'L4: Factura duplicada a otro destino'), (5,'L5: Cuenta contable incorrecta'), (6,'L6: Información de importes de la factura incorrecta'),
                            (7,'L7: Información de retenciones de la factura incorrecta'), (8,'L8: Contrato incorrecto o inexistente'),
                            (9,'L9: ERP Factura duplicada y/o enviada a más de un destino'), (10,'L10: ERP Cuenta asociada incorrecta o faltante'),
                            (11,'L11: ERP Error en importes y/o retenciones'), (12,'L12: ERP Falta información en la factura'),
                            (13,'L13: FACe Error en CIF de remitente'), (14,'L14: FACe Error en CIF del destinatario'), (15,'L15: FACe Error en el punto de acceso'),
                            (16,'L16: FACe Error en la formación del mensaje a la administración'), (17,'L17: FACe Error en la conexión con la administración'),
                            (18,'L18: Se debe enviar por otro canal'), (19,'L19: Facturas emitidas intraco.mda.-'), (20,'L20: facturas extranjeras.mda')
                          ) AS VALS(id, descripcion)
                          SELECT * FROM (VALUES
                            (1,'ES01-estado contabilizada sin pago'), (2,'ES02-estado pagada'), (3,'ES03-estado rechazada'), (4,'ES04-estado aceptada sin pago'), (-1,'Pendiente')
                          ) AS VALS(id, descripcion)
                          SELECT DISTINCT FMV_TIPOFACTURAEMISOR AS tipoFacturaEmisor FROM dbo.CFACTURASMETA WHERE FMV_TIPOFACTURAEMISOR IS NOT NULL AND FMV_TIPOFACTURAEMISOR <> '' ORDER BY FMV_TIPOFACTURAEMISOR;
                          SELECT * FROM (VALUES
                            (0,'Ningun envio'), (1,'Solo email'), (2,'Sobre e-factura'), (3,'Sobre e-factura y sobre email')
                          ) AS VALS(id, descripcion)
                          SELECT * FROM (VALUES
                            (1,'Primera adquisición OUA'), (2,'Importación BOE'), (16,'Compra Admón'),
                            (20,'Pago Anticipado'), (24,'Recepción activos fijos sin vencimiento pago'),
                            (10,'Compra intracomunitaria'), (19,'Df. Intracomunitaria'),
                            (40,'IVA gasto pre-OUA o prorrata'), (32,'Df. IVA Compra intracomunitaria sobre bienes'), (18,'Df. IVA Transmisiones. Art. 7 Ley IRPF'),
                            (17,'Df. IVA Compra intracomunitaria sobre servicios'), (15,'Df. IVA Compra bienes contra.régimen.OSS'),
                            (9,'Df. IVA Compra bienes contra.régimen.IOSS'), (33,'Df. IVA compra de bienes importación'), (34,'Df. IVA compra de bienes BOE'),
                            (21,'Df. IVA compra de oro inversión local'), (22,'Df. IVA Compra intracomunitaria oro inversión'),
                            (35,'Df. IVA Recargo de Equivalencia'), (27,'Compra exenta Artculo 21 LIVA (Comercios internacionales)'),
                            (28,'Compra exenta Artculo 22 LIVA (Aeronaves/Buques/Plataformas...)'), (29,'Compra exenta Artculo 23 LIVA (Exportaciones de no establecidos)'),
                            (30,'Compra exenta Artculo 24 LIVA (Exportaciones bienes contra.pto.fr.)'), (31,'Compra exenta Artculo 25 LIVA (Exportaciones vehículos a socios)'),
                            (36,'Df. IVA Compra a servicio exterior'), (26,'Df. IVA Compras Interusuario Ley IRPF'), (37,'Df. IVA Compras con B.cordinadas. Ley IRPF'),
                            (25,'Df. IVA Exceso en IVA de caja'), (39,'Df. IVA Otras transacciones'), (38,'Otras Transacciones'), (41,'IVA pagado viajes'),
                            (42,'Compras de activos materiales de naturaleza agraria'), (43,'Compras de derechos de producción agrícolas'),
                            (44,'Prestación de servicios para un cliente móvil'), (45,'Prestaciones de servicios para un cliente móvil inactivo'),
                            (46,'Prestaciones de servicios para un cliente móvil hasta que desactive la roaming.'), (47,'Suministros de gas por gasoductos'),
                            (48,'Suministros de electricidad'), (49,'Suministros de calor o frío'), (50,'Otras Trans. con Recticación de Deducción anual'),
                            (51,'Adquisiciones de energía eléctrica procedente de energias renovables'), (52,'Adquisiciones de gas o calor a comunidades energéticas locales'),
                            (53,'Adquisiciones de energía eléctrica a comunidades energéticas locales'), (54,'Servicios exteriores por los que se soporten retenciones por rendimientos de capital mobiliario (no Espania).')
                          ) AS VALS(id, descripcion)
                          SELECT * FROM (VALUES (1,'Cobro de la operación'), (2,'Pago aplazado o fraccionado')) AS VALS(id, descripcion)
                         ");

                    // Dapper's grid reader returns result sets strictly in the order the
                    // statements appear in the batch, so each variable receives whatever set sits
                    // at its position and its name decides nothing. Adding, removing or reordering
                    // a SELECT shifts every later read, so the SQL text and this list of reads
                    // must be edited together.
                    var tpv = (await multi.ReadAsync()).ToList();
                    var cobs = (await multi.ReadAsync()).ToList();
                    var fpgs = (await multi.ReadAsync()).ToList();
                    var clis = (await multi.ReadAsync()).ToList();
                    var ages = (await multi.ReadAsync()).ToList();
                    var ctas = (await multi.ReadAsync()).ToList();
                    // The seventh set is the currency list. Its esEuro column is computed in SQL
                    // as 1 when the description matches '%Euro%' or '%EUR%', and 0 otherwise.
                    var mons = (await multi.ReadAsync()).ToList();
                    var deps = (await multi.ReadAsync()).ToList();
                    // The ninth set is the dbo.CONTENIDOMATRIZ query limited to ent_id values 10,
                    // 13, 14, 15, 19 and 20. NOT LIKE 'Tarea' has no wildcard, so it drops only
                    // names that match 'Tarea' as a whole.
                    var trabs = (await multi.ReadAsync()).ToList();
                    var prjs = (await multi.ReadAsync()).ToList();
                    var camps = (await multi.ReadAsync()).ToList();
                    // The twelfth set holds the due-date codes whose cdc_anulado is 0 or NULL. A
                    // NULL plazo becomes 0, a missing indicator name becomes 'DF', a NULL
                    // cdc_cnmfrom becomes 36 and a NULL cdc_matodo becomes 'DF'.
                    var vtos = (await multi.ReadAsync()).ToList();
                    // The thirteenth set is the dbo.PAIS query. The paises entry below
                    // post-processes this list, and its ISNULL defaults supply 23, 26, 25, 27 and
                    // 28 for the five cnm columns when they are NULL.
                    var ivas = (await multi.ReadAsync()).ToList();
                    var provs = (await multi.ReadAsync()).ToList();
                    var rprs = (await multi.ReadAsync()).ToList();
                    var cdps = (await multi.ReadAsync()).ToList();
                    var cmps = (await multi.ReadAsync()).ToList();
                    var erps = (await multi.ReadAsync()).ToList();
                    // Only periods of dbo.CSDIARIO with pgs_cerrado = 0 are returned, in
                    // pgs_periodopos order.
                    var peri = (await multi.ReadAsync()).ToList();
                    // Rows whose rmt_definformatotexto is NULL or empty are excluded, and the rest
                    // are ordered by that text.
                    var momto = (await multi.ReadAsync()).ToList();
                    // her_editable <> 'N' also excludes rows where her_editable is NULL, because
                    // the comparison with NULL is never true in SQL.
                    var cons = (await multi.ReadAsync()).ToList();
                    var regs = (await multi.ReadAsync()).ToList();
                    // The twenty-third set is dbo.TIPOSIVA, with NULL retencion and iva turned
                    // into 0 and the rows ordered by iva, then name. It is published under the key
                    // retenciones.
                    var ivasTipos = (await multi.ReadAsync()).ToList();
                    var aliasBanco = (await multi.ReadAsync()).ToList();
                    var claves340 = (await multi.ReadAsync()).ToList();
                    var tipoFacturaOpts = (await multi.ReadAsync()).ToList();
                    var tipoRectOpts = (await multi.ReadAsync()).ToList();
                    var artis = (await multi.ReadAsync()).ToList();
                    var metod = (await multi.ReadAsync()).ToList();
                    var meta = (await multi.ReadAsync()).ToList();
                    var rets = (await multi.ReadAsync()).ToList();
                    var mats = (await multi.ReadAsync()).ToList();
                    var droRet = (await multi.ReadAsync()).ToList();
                    var traspasos = (await multi.ReadAsync()).ToList();
                    var cmpTown = (await multi.ReadAsync()).ToList();
                    var atv = (await multi.ReadAsync()).ToList();
                    var tcliOpts = (await multi.ReadAsync()).ToList();
                    var opTrans = (await multi.ReadAsync()).ToList();
                    var causaEx = (await multi.ReadAsync()).ToList();
                    var causaEx347 = (await multi.ReadAsync()).ToList();
                    var rectCausas = (await multi.ReadAsync()).ToList();
                    var tipoSerie = (await multi.ReadAsync()).ToList();
                    var tipoPago = (await multi.ReadAsync()).ToList();
                    var metodoPago = (await multi.ReadAsync()).ToList();
                    var rectOpciones = (await multi.ReadAsync()).ToList();
                    var erpEstados = (await multi.ReadAsync()).ToList();
                    var tipoFacturaEmisorOpts = (await multi.ReadAsync()).ToList();
                    var envioFactura = (await multi.ReadAsync()).ToList();
                    var tipoFactura = (await multi.ReadAsync()).ToList();
                    // The batch has no SELECT for the five cnm option lists, so they go out empty
                    // rather than being read past the batch's last set.
                    var cnmIban165 = new List<dynamic>();
                    var isoMoneda167 = new List<dynamic>();
                    var intercomunitaria = new List<dynamic>();
                    var opsEuropeas = new List<dynamic>();
                    var campoCta = new List<dynamic>();
                    // This is the last read. Every set is materialized with ToList before the
                    // object is built, so serialization does not need the reader or the
                    // connection.
                    var tipoPeriodicidad = (await multi.ReadAsync()).ToList();

                    // Each entry copies its row list with Cast<object>().ToList(), so the row
                    // objects themselves are shared, not copied. paises is built by a delegate
                    // that is invoked immediately and edits each row of ivas as a dictionary.
                    // ESRESIDENTE is set to 1 when the alphanumeric code converts to 34, 724 or
                    // 22, and to 0 otherwise, with a null code counting as 0. NOMBRE is replaced
                    // by "code - name". TELEFONO is split on ';', empty pieces are dropped and the
                    // rest trimmed, so "A; B;;C" gives ["A","B","C"] and a blank value gives an
                    // empty array. Because the ivas entry holds the same rows, it shows these
                    // edits too.
                    var catalogo = new
                    {
                        tiposVenc = tpv.Cast<object>().ToList(),
                        cobros = cobs.Cast<object>().ToList(),
                        formasPago = fpgs.Cast<object>().ToList(),
                        clientes = clis.Cast<object>().ToList(),
                        agentes = ages.Cast<object>().ToList(),
                        centros = ctas.Cast<object>().ToList(),
                        monedas = mons.Cast<object>().ToList(),
                        departamentos = deps.Cast<object>().ToList(),
                        trabajadores = trabs.Cast<object>().ToList(),
                        proyectos = prjs.Cast<object>().ToList(),
                        camposVinc = camps.Cast<object>().ToList(),
                        vencimientos = vtos.Cast<object>().ToList(),
                        paises = ((Func<IList<object>>)(() => { var pl = (System.Collections.IList)ivas.ToList(); for (int pi = 0; pi < pl.Count; pi++) { var pr = (System.Collections.Generic.IDictionary<string, object>)pl[pi]; var aid = Convert.ToInt32(pr["ALFANUMERICO"] ?? 0); pr["ESRESIDENTE"] = (aid == 34 || aid == 724 || aid == 22) ? 1 : 0; pr["NOMBREALFANUMERICO"] = $"{pr["ALFANUMERICO"]} - {pr["NOMBRE"]}"; pr["NOMBRE"] = pr["NOMBREALFANUMERICO"]; /* Partir Telefono por ";" para generar array telefonos */ var telStr = Convert.ToString(pr["TELEFONO"]) ?? ""; var telArr = string.IsNullOrWhiteSpace(telStr) ? Array.Empty<string>() : telStr.Split(';', StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()).ToArray(); pr["TELEFONOS"] = telArr; } return (IList<object>)pl; }))(),
                        proveedores = provs.Cast<object>().ToList(),
                        regimenesTrabajadores = rprs.Cast<object>().ToList(),
                        delegaciones = cdps.Cast<object>().ToList(),
                        partimientos = cmps.Cast<object>().ToList(),
                        erps = erps.Cast<object>().ToList(),
                        periodosInternos = peri.Cast<object>().ToList(),
                        mensajesFijos = momto.Cast<object>().ToList(),
                        herramientasErp = cons.Cast<object>().ToList(),
                        regionesFiscales = regs.Cast<object>().ToList(),
                        ivas = ivas.Cast<object>().ToList(),
                        retenciones = ivasTipos.Cast<object>().ToList(),
                        aliasBanco = aliasBanco.Cast<object>().ToList(),
                        claves340 = claves340.Cast<object>().ToList(),
                        tipoFacturaOptions = tipoFacturaOpts.Cast<object>().ToList(),
                        tipoRectificativaOptions = tipoRectOpts.Cast<object>().ToList(),
                        articulos = artis.Cast<object>().ToList(),
                        metodos = metod.Cast<object>().ToList(),
                        metadatos = meta.Cast<object>().ToList(),
                        rets = rets.Cast<object>().ToList(),
                        mats = mats.Cast<object>().ToList(),
                        droRet = droRet.Cast<object>().ToList(),
                        traspasos = traspasos.Cast<object>().ToList(),
                        cmpTown = cmpTown.Cast<object>().ToList(),
                        atv = atv.Cast<object>().ToList(),
                        tcliOpts = tcliOpts.Cast<object>().ToList(),
                        opTrans = opTrans.Cast<object>().ToList(),
                        causaEx = causaEx.Cast<object>().ToList(),
                        causaEx347 = causaEx347.Cast<object>().ToList(),
                        rectCausasOptions = rectCausas.Cast<object>().ToList(),
                        tipoSerie = tipoSerie.Cast<object>().ToList(),
                        tipoPago = tipoPago.Cast<object>().ToList(),
                        metodoPago = metodoPago.Cast<object>().ToList(),
                        rectOpciones = rectOpciones.Cast<object>().ToList(),
                        erpEstados = erpEstados.Cast<object>().ToList(),
                        tipoFacturaEmisorOptions = tipoFacturaEmisorOpts.Cast<object>().ToList(),
                        envioFactura = envioFactura.Cast<object>().ToList(),
                        tipoFactura = tipoFactura.Cast<object>().ToList(),
                        cnmIban165Options = cnmIban165.Cast<object>().ToList(),
                        isoMoneda167Options = isoMoneda167.Cast<object>().ToList(),
                        intercomunitariaOptions = intercomunitaria.Cast<object>().ToList(),
                        opsEuropeasOptions = opsEuropeas.Cast<object>().ToList(),
                        campoCtaOptions = campoCta.Cast<object>().ToList(),
                        tipoPeriodicidad = tipoPeriodicidad.Cast<object>().ToList()
                    };

                    // System.Text.Json keeps the property names exactly as declared, so renaming a
                    // property above changes the JSON key the clients receive.
                    return System.Text.Json.JsonSerializer.Serialize(catalogo);
                });

                // A null result from the helper means no catalogue string is available.
                if (res == null)
                {
                    // In that case the client gets an empty JSON array, not an object, so callers
                    // must handle both shapes.
                    return Ok(Array.Empty<object>());
                }

                // The cached string is written as it stands with an application/json content type,
                // so the catalogue is not serialized a second time per request.
                return Content(res, "application/json");
        }

        /// <summary>
        /// Reports the resync counters computed by GetResyncContadoresAsync.
        /// </summary>
        [HttpGet("resync-contadores")]
        public async Task<IActionResult> GetResyncContadores()
        {
            // Any exception from the helper ends in the catch below, so the action never throws to
            // the framework.
            try
            {
                // The connection is created but not opened here, and GetResyncContadoresAsync
                // receives it in that state. It is disposed when the try block exits.
                using var connection = new SqlConnection(_connectionString);
                var counts = await GetResyncContadoresAsync(connection);
                // The helper's result is wrapped unchanged under counts, next to success = true.
                return Ok(new { success = true, counts });
            }
            catch (Exception ex)
            {
                // The full exception goes only to the log.
                _logger.LogError(ex, "Error obteniendo contadores de resincronización");
                // The client sees a fixed message, with no exception details.
                return StatusCode(500, new { success = false, error = "Error de servidor" });
            }
        }

        /// <summary>
        /// Re-synchronizes a batch of invoiced quotes. limit caps how many ids are taken, and
        /// ejercicioDesde can move the earliest year considered.
        /// </summary>
        [HttpPost("resync-pendientes")]
        public async Task<IActionResult> ResyncPendientes([FromQuery] int limit = 500, [FromQuery] int? ejercicioDesde = null)
        {
            // Takes the first eight characters of the GUID's default string form, which are hex
            // digits before the first hyphen. The same value tags every log line and every
            // ResyncPolizaInternalAsync call of this request, so a whole batch can be found in the
            // logs.
            var correlationId = Guid.NewGuid().ToString().Substring(0, 8);  // Correlation ID para logging

            // Validar límite
            if (limit <= 0 || limit > 5000) limit = 1000;

            // The limit check just above does not clamp. Any value outside 1 to 5000 becomes 1000,
            // so limit=6000 and limit=0 both give 1000, while the default 500 passes unchanged.
            var hoy = DateTime.Today;
            // By default the batch looks back to the start of the previous year.
            var ejercicioMin = hoy.Year - 1;
            // ejercicioDesde is used only when it lies between 2020 and the current year
            // inclusive. Any other value is ignored silently and the previous-year default stays.
            if (ejercicioDesde.HasValue && ejercicioDesde.Value >= 2020 && ejercicioDesde.Value <= DateTime.Today.Year)
                ejercicioMin = ejercicioDesde.Value;
            // The counters and the result list are declared outside the try block so that the
            // catch can still report the progress made before a failure.
            int integradasOk = 0, integradasError = 0;
            var resyncResults = new List<object>();

            try
            {
                // The connection is shared by the owner lookup, the id query and every per-quote
                // resync in the loop, and it is disposed when the try block exits.
                using var connection = new SqlConnection(_connectionString);
                await connection.OpenAsync();

                // OBTENER USUARIO DE BASE DE DATOS DEL USUARIO LOGUEADO
                    string? dbUserRes = null;
                // Callers with either admin role keep dbUserRes null and see every quote. Everyone
                // else is limited to quotes whose prd_usualta equals their database user name.
                if (!User.IsInRole("SUPERADMIN") && !User.IsInRole("CLIENTE_TECNICO"))
                {
                    // This value becomes @DbUser below. A null value takes the @DbUser IS NULL
                    // branch, which applies no owner filter.
                    dbUserRes = await GetCurrentUserDbNameAsync(connection);
                }

                // Picks up to @Limit quote ids. A quote qualifies when it is invoiced (prd_idfac
                // above 0, with NULL counted as 0), not cancelled, is its own head row (prd_id =
                // prd_idlpre) and is dated on or after January 1 of ejercicioMin. Ordering by
                // prd_sincropdte descending puts rows flagged as pending first, with the newest id
                // first within each group, so TOP keeps those when more rows qualify than the
                // limit allows.
                var ids = (await connection.QueryAsync<long>(@"
                    SELECT TOP (@Limit) p.prd_id
                      FROM dbo.PRESUPUESTOCABECERA p WITH (NOLOCK)
                     WHERE ISNULL(p.prd_idfac,0) > 0
                       AND ISNULL(p.prd_anulado,0) = 0
                       AND p.prd_id = p.prd_idlpre
                       -- v2.1: Filtro temporal OBLIGATORIO (entidad de movimiento transaccional)
                       AND p.prd_fecha >= @FechaMin
                       AND (@DbUser IS NULL OR p.prd_usualta = @DbUser)
                     ORDER BY p.prd_sincropdte DESC, p.prd_id DESC
                ", new { Limit = limit, FechaMin = new DateTime(ejercicioMin,1,1), DbUser = dbUserRes })).ToList();

                // The count is logged before any work starts, so a batch that later fails still
                // shows how many ids were picked.
                _logger.LogInformation("[RESYNC-BATCH] [corr:{Corr}] Pendientes a resincronizar: {Pend}",
                    correlationId, ids.Count);

                // Quotes are processed one at a time, in query order, on the shared connection.
                foreach (var id in ids)
                {
                    // A result with success false is counted as a failure and the loop goes on. An
                    // exception, by contrast, leaves the loop at once and goes to the catch with
                    // the counts reached so far.
                    var rApi = await ResyncPolizaInternalAsync(connection, id, correlationId);
                    if (((dynamic)rApi).ok == true) integradasOk++; else integradasError++;
                    // Every per-quote result is kept in processing order and returned as detalles.
                    resyncResults.Add(rApi);
                }

                // On this path ok plus err always equals the number of ids picked.
                _logger.LogInformation("[RESYNC-BATCH] [corr:{Corr}] Total: ok={Ok} err={Err}",
                    correlationId, integradasOk, integradasError);

                // procesadas is the number of ids selected, which on this path equals exitos plus
                // fallos.
                return Ok(new {
                    success = true,
                    procesadas = ids.Count,
                    exitos = integradasOk,
                    fallos = integradasError,
                    detalles = resyncResults
                });
            }
            catch (Exception ex)
            {
                // The correlation id links this error to the per-quote log lines written before
                // it.
                _logger.LogError(ex, "[RESYNC-ERROR] [corr:{Corr}] Batch resync-pendientes fallido", correlationId);
                // The client still gets the partial counts and the results gathered before the
                // failure, so it can tell which quotes were already processed.
                return StatusCode(500, new {
                    success = false,
                    error = "Error de servidor",
                    exitos = integradasOk,
                    fallos = integradasError,
                    detalles = resyncResults
                });
            }
        }

        /// <summary>
        /// Re-synchronizes a single quote identified by polizaId in the route.
        /// </summary>
        [HttpPost("{polizaId}/resync")]
        public async Task<IActionResult> ResyncPoliza(long polizaId)
        {
            // The id is created per request, so a single resync gets its own tag in the logs.
            var correlationId = Guid.NewGuid().ToString().Substring(0, 8);  // Correlation ID para logging

            try
            {
                using var connection = new SqlConnection(_connectionString);
                await connection.OpenAsync();

                // OBTENER USUARIO DE BASE DE DATOS DEL USUARIO LOGUEADO
                    string? dbUserRes = null;
                // Callers with either admin role skip the ownership check. Everyone else may act
                // only on a quote they created.
                if (!User.IsInRole("SUPERADMIN") && !User.IsInRole("CLIENTE_TECNICO"))
                {
                    // The caller's database user name is compared with prd_usualta in the next
                    // query.
                    dbUserRes = await GetCurrentUserDbNameAsync(connection);
                    // SELECT TOP 1 1 returns either one row or none, and Dapper's
                    // ExecuteScalarAsync<int> yields 0 when there is no row. If dbUserRes is null,
                    // prd_usualta = NULL never matches, so the result is also 0.
                    var owns = await connection.ExecuteScalarAsync<int>("SELECT TOP 1 1 FROM dbo.PRESUPUESTOCABECERA WHERE prd_id = @id AND prd_usualta = @u", new { id = polizaId, u = dbUserRes });
                    // A quote that does not exist and a quote owned by someone else both get the
                    // same 403, so the response does not reveal which ids exist.
                    if (owns == 0) return StatusCode(403, new { success = false, polizaId, error = "Acceso denegado" });
                }

                // This is the same per-quote routine the batch uses, called with this request's
                // correlation id.
                var rApi = await ResyncPolizaInternalAsync(connection, polizaId, correlationId);
                // The status is 200 whatever the outcome, so the client must read the success flag
                // inside the result to know whether the resync worked.
                return Ok(rApi);
            }
            catch (Exception ex)
            {
                // Both the correlation id and the quote id are logged with the exception.
                _logger.LogError(ex, "[RESYNC-ERROR] [corr:{Corr}] Resync poliza {Id} fallido", correlationId, polizaId);
                // The response echoes polizaId, so a client firing several single resyncs can
                // match each error to its quote.
                return StatusCode(500, new { success = false, error = "Error de servidor", polizaId });
            }
        }
    }
}
