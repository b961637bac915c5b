/*
 * Lets the issuer (NE) and the client (FC) each sign a contract once with their certificate and
 * encrypted private key, then checks those signatures later. FirmarAsync checks the inputs, the
 * contract and the certificate before it opens a transaction. Inside the transaction it locks the
 * contract row and freezes one copy of the document. That copy is the rendered HTML stored in the
 * contract row, plus a best-effort copy on disk. Every later signer must sign those same bytes,
 * identified by their SHA-256 hash. ObtenerDocumentoCongeladoAsync and VerificarAsync read the
 * frozen bytes back through LeerConHashAsync, which returns only bytes whose hash matches.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services;
using IFile = System.IO.File;
using IPath = System.IO.Path;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos
{
    /// <summary>
    /// Holds no state between calls beyond its injected services; each public method opens and
    /// disposes its own connection, so methods can be called in any order.
    /// </summary>
    public class ContratoFirmaService : IContratoFirmaService
    {
        /// <summary>
        /// Connection factory for the contract tables; FirmarAsync runs all of its writes on one
        /// transaction of a single connection taken from it.
        /// </summary>
        private readonly ICrmDbContext _db;
        private readonly IContratoPdfService _pdf;
        private readonly IContratosService _svc;
        private readonly IEmisorFiscalService _emisor;
        private readonly ILogger<ContratoFirmaService> _logger;

        // Copia de respaldo del documento firmado, fuera de la raíz de la webapp.
        private const string RutaBase = @"C:\EnlaceComercialPro\Contratos";

        // Topes de tamaño (64 KB).
        public const int MaxBytesArchivo = 65_536;

        /// <summary>
        /// Shared by the read path and the signing path, so a caller sees the same text whether the
        /// frozen document is missing or fails its hash.
        /// </summary>
        private const string MsgDocumentoFaltante = "Falta el documento firmado del contrato; restaúralo desde el respaldo antes de continuar.";

        /// <summary>
        /// Closed list compared after trimming and upper-casing: NE takes the expected RFC from the
        /// fiscal issuer service and FC from the contract's ClienteRFC.
        /// </summary>
        private static readonly string[] PartesValidas = { "NE", "FC" };

        /// <summary>
        /// Keeps the injected services as they are, without checking them for null.
        /// </summary>
        public ContratoFirmaService(
            ICrmDbContext db,
            IContratoPdfService pdf,
            IContratosService svc,
            IEmisorFiscalService emisor,
            ILogger<ContratoFirmaService> logger)
        {
            _db = db;
            _pdf = pdf;
            _svc = svc;
            _emisor = emisor;
            _logger = logger;
        }

        /// <summary>
        /// True as soon as any party has signed; one signature row is enough.
        /// </summary>
        public async Task<bool> TieneFirmasAsync(int idContrato)
        {
            using var cnn = _db.OpenConnection();
            return await cnn.ExecuteScalarAsync<int>(
                @"SELECT COUNT(1) FROM CVC_ContratoFirma WHERE IdContrato = @id;", new { id = idContrato }) > 0;
        }

        // El IdContrato se consulta por el Id de la FIRMA, nunca se toma del formulario.
        public async Task<int?> ContratoDeFirmaAsync(int idFirma)
        {
            using var cnn = _db.OpenConnection();
            return await cnn.QueryFirstOrDefaultAsync<int?>(
                @"SELECT IdContrato FROM CVC_ContratoFirma WHERE IdFirma = @id;", new { id = idFirma });
        }

        /// <summary>
        /// Ties on FechaFirma are broken by IdFirma, so the first row is the earliest insert and
        /// ObtenerDocumentoCongeladoAsync takes its reference hash from it.
        /// </summary>
        public async Task<IEnumerable<ContratoFirmaDto>> ListarFirmasAsync(int idContrato)
        {
            const string sql = @"
SELECT IdFirma, IdContrato, Parte, RfcFirmante, NombreFirmante, NumeroSerieCert,
       HashDocumento, FechaFirma, CertNotAfter
FROM CVC_ContratoFirma
WHERE IdContrato = @id
ORDER BY FechaFirma, IdFirma;";
            using var cnn = _db.OpenConnection();
            return await cnn.QueryAsync<ContratoFirmaDto>(sql, new { id = idContrato });
        }

        // Un archivo con hash distinto al de su fila no es aceptable.
        private async Task<byte[]?> LeerConHashAsync(string? ruta, byte[]? respaldoBd, string? hashEsperado)
        {
            if (!string.IsNullOrWhiteSpace(ruta) && IFile.Exists(ruta))
            {
                try
                {
                    var bytes = await IFile.ReadAllBytesAsync(ruta!);
                    if (Convert.ToHexString(SHA256.HashData(bytes)).Equals(hashEsperado, StringComparison.OrdinalIgnoreCase))
                    {
                        return bytes;
                    }
                    _logger.LogWarning("C3.13: hash inconsistente en {Ruta}; se intenta el respaldo en BD.", ruta);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "C3.13: error leyendo {Ruta}; se intenta el respaldo en BD.", ruta);
                }
            }

            // An empty or null database copy is skipped, so it never matches a hash.
            if (respaldoBd is { Length: > 0 } && Convert.ToHexString(SHA256.HashData(respaldoBd)).Equals(hashEsperado, StringComparison.OrdinalIgnoreCase))
            {
                return respaldoBd;          // Respaldo en BD con hash íntegro.
            }

            return null;
        }

        /// <summary>
        /// With no signatures it returns an empty result with no error, since nothing has been
        /// frozen yet. Otherwise the reference hash comes from the signature rows, not from the
        /// contract row, so bytes rewritten in the contract row after signing are refused.
        /// </summary>
        public async Task<DocumentoCongelado> ObtenerDocumentoCongeladoAsync(int idContrato)
        {
            var resultado = new DocumentoCongelado { Firmas = (await ListarFirmasAsync(idContrato)).ToList() };
            resultado.TieneFirmas = resultado.Firmas.Count > 0;
            if (!resultado.TieneFirmas)
            {
                return resultado;
            }

            // La invariante del lote exige una única versión del documento.
            var hashGlobal = resultado.Firmas.Select(f => f.HashDocumento).FirstOrDefault(h => !string.IsNullOrWhiteSpace(h));
            // Signature rows exist but none carries a hash: reported as a missing document rather
            // than serving unverified bytes.
            if (string.IsNullOrWhiteSpace(hashGlobal))
            {
                resultado.Error = MsgDocumentoFaltante;
                return resultado;
            }

            using var cnn = _db.OpenConnection();
            // Se recupera el respaldo en BD y la ruta en disco, y se coteja con el hash.
            var fila = await cnn.QueryFirstOrDefaultAsync<(string? Ruta, byte[]? Rtf)>(
                @"SELECT Ruta, RtfPrueba FROM CVC_Contrato WHERE IdContrato = @id;", new { id = idContrato });
            // A missing contract row gives a tuple of nulls here, which ends in the
            // missing-document message.
            resultado.Bytes = await LeerConHashAsync(fila.Ruta, fila.Rtf, hashGlobal);
            if (resultado.Bytes == null)
            {
                resultado.Error = MsgDocumentoFaltante;
            }
            return resultado;
        }

        /// <summary>
        /// Returns failures as FirmaResultado with Ok false and a message instead of throwing. All
        /// checks that need no lock run before the transaction, so a bad password or certificate
        /// never touches the database.
        /// </summary>
        public async Task<FirmaResultado> FirmarAsync(int idContrato, string parte, byte[] cer, byte[] key, string password, string usuario)
        {
            // La parte se normaliza y se valida sobre una lista cerrada (no confía en el cliente).
            parte = (parte ?? "").Trim().ToUpperInvariant();
            if (!PartesValidas.Contains(parte))
            {
                return Falla("Parte inválida.");
            }
            if (cer == null || cer.Length == 0)
            {
                return Falla("El certificado es obligatorio.");
            }
            if (key == null || key.Length == 0)
            {
                return Falla("La llave del certificado es obligatoria.");
            }
            // Inputs are checked in this order: party, certificate present, key present, size,
            // password. The first failure decides the message.
            if (cer.Length > MaxBytesArchivo || key.Length > MaxBytesArchivo)
            {
                return Falla("El certificado y la llave no deben exceder 64 KB cada uno.");
            }
            if (string.IsNullOrEmpty(password))
            {
                return Falla("La contraseña del certificado es obligatoria.");
            }

            // --- Validaciones previas (no se lacra nada si alguna falla) ---
            var det = await _svc.GetDetalleAsync(idContrato);
            if (det == null)
            {
                return Falla("Contrato no encontrado.");
            }
            var c = det.Contrato;

            // A blank status passes this early check. The locked re-read inside the transaction
            // accepts only CREADO, EMITIDO and RENOVADO.
            var estatus = (c.Estatus ?? "").Trim().ToUpperInvariant();
            if (estatus != "CREADO" && estatus != "EMITIDO" && estatus != "RENOVADO" && estatus != "")
            {
                return Falla($"No se puede firmar un contrato en estatus '{estatus}'.");
            }
            // Compares dates only, so a contract ending today can still be signed today.
            if (c.FechaFin.HasValue && c.FechaFin.Value.Date < DateTime.Today)
            {
                return Falla("No se puede firmar un contrato vencido.");
            }

            string rfcEsperado;
            if (parte == "NE")
            {
                try
                {
                    // The issuer RFC is fetched at signing time. Any failure, or a blank RFC,
                    // stops the signature rather than comparing against an empty value.
                    rfcEsperado = (await _emisor.ObtenerAsync()).Rfc;
                }
                catch (EmisorFiscalNoDisponibleException)
                {
                    // No se firma con datos vacíos.
                    return Falla("No se pudo identificar el RFC del emisor.");
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "C3.21: error consultando el emisor fiscal al firmar el contrato {IdContrato}.", idContrato);
                    return Falla("No fue posible consultar los datos del emisor.");
                }
                if (string.IsNullOrWhiteSpace(rfcEsperado))
                {
                    return Falla("No se pudo identificar el RFC del emisor.");
                }
            }
            else
            {
                rfcEsperado = c.ClienteRFC;
                if (string.IsNullOrWhiteSpace(rfcEsperado))
                {
                    // FC con RFC vacío: nadie podía firmarlo como cliente.
                    return Falla("El cliente no tiene RFC capturado en el contrato.");
                }
            }

            X509Certificate2 cert;
            try
            {
                // Any parse failure is reported as an invalid certificate. From here on, the
                // finally block disposes cert on every exit path.
                cert = new X509Certificate2(cer);
            }
            catch
            {
                return Falla("El archivo no es un certificado válido.");
            }

            try
            {
                // La llave se importa en memoria; no vive más que este método.
                using var rsaKey = RSA.Create();
                try
                {
                    // The key must be encrypted PKCS#8 that opens with this password. A wrong
                    // password and a wrong format give the same message.
                    rsaKey.ImportEncryptedPkcs8PrivateKey(password.AsSpan(), key, out _);
                }
                catch
                {
                    return Falla("La contraseña o la llave no corresponden al certificado.");
                }

                // La llave privada debe corresponder a la clave pública del certificado.
                try
                {
                    using var rsaPub = cert.GetRSAPublicKey();
                    if (rsaPub == null)
                    {
                        return Falla("El certificado no contiene una llave pública válida.");
                    }

                    // The match is decided by comparing the RSA moduli byte by byte; a null
                    // modulus on either side counts as a mismatch.
                    var pubXml = rsaPub.ExportParameters(false).Modulus;
                    var keyXml = rsaKey.ExportParameters(false).Modulus;
                    if (pubXml == null || keyXml == null || !pubXml.SequenceEqual(keyXml))
                    {
                        return Falla("La llave privada no corresponde al certificado cargado.");
                    }
                }
                catch
                {
                    return Falla("No se pudo validar la llave pública del certificado.");
                }

                // Vigencia: el certificado debe estar vigente respecto a la fecha del servidor.
                var ahora = DateTime.Now;
                // NotBefore and NotAfter come back in local time, so they are compared against
                // local DateTime.Now. The same instant is passed to the chain check.
                if (ahora < cert.NotBefore || ahora > cert.NotAfter)
                {
                    return Falla($"El certificado está fuera de su vigencia ({cert.NotBefore:yyyy-MM-dd} a {cert.NotAfter:yyyy-MM-dd}).");
                }

                // Cadena X.509 verificada con el reloj del servidor.
                var cadena = ValidadorEFirmaSat.ValidarCadena(cert, ahora, true);
                if (!cadena.Ok)
                {
                    return Falla(cadena.Error ?? "El certificado no tiene una cadena válida.");
                }

                // Identidad del firmante, contrastada contra la parte FC/NE.
                var rfcCert = ValidadorEFirmaSat.ObtenerCurp(cert);
                var nombreCert = cert.GetNameInfo(X509NameType.SimpleName, false) ?? "";
                // Computed before the RFC check so every value written later comes from the same
                // certificate.
                var serie = FormatearSerie(cert);

                // The certificate RFC must equal the expected party RFC after trimming, ignoring
                // case. A certificate with no readable RFC is rejected.
                if (string.IsNullOrWhiteSpace(rfcCert) || !rfcEsperado.Trim().Equals(rfcCert.Trim(), StringComparison.OrdinalIgnoreCase))
                {
                    return Falla($"El certificado es de '{rfcCert}', que no es el RFC de la parte {parte} ({rfcEsperado.Trim()}).");
                }

                var conn = _db.OpenConnection();
                // The using block disposes the connection on every return, including the early
                // rollbacks.
                using (conn)
                {
                    using var tx = conn.BeginTransaction();
                    try
                    {
                        // --- 3a. Relee el contrato con bloqueo dentro de la transacción ---
                        var fila = await conn.QueryFirstOrDefaultAsync<(string? Estatus, DateTime? Fin, string? Ruta, byte[]? Respaldo, DateTime? Inicio)>(
                            @"SELECT Estatus, FechaFin, Ruta, RtfPrueba, FechaInicio
                              FROM CVC_Contrato WITH (UPDLOCK, HOLDLOCK) WHERE IdContrato = @id;", new { id = idContrato }, tx);
                        // A null status is read as "no row", because the tuple defaults to nulls
                        // when the query finds nothing.
                        if (fila.Estatus == null)
                        {
                            tx.Rollback();
                            return Falla("Contrato no encontrado.");
                        }

                        // Re-lee el estatus dentro de la transacción y lo revalida antes de lacrar.
                        var estatusTx = fila.Estatus.Trim().ToUpperInvariant();
                        if (estatusTx != "CREADO" && estatusTx != "EMITIDO" && estatusTx != "RENOVADO")
                        {
                            tx.Rollback();
                            return Falla($"No se puede firmar un contrato en estatus '{estatusTx}'.");
                        }
                        // The same expiry rule as before the lock, repeated because the row may
                        // have changed in between.
                        if (fila.Fin.HasValue && fila.Fin.Value.Date < DateTime.Today)
                        {
                            tx.Rollback();
                            return Falla("No se puede firmar un contrato vencido.");
                        }

                        // La tabla de firmas manda: las partes ya capturadas deben compartir
                        // hash con el documento; si difieren, el documento se resguardó de nuevo.
                        var hashesPrevios = (await conn.QueryAsync<(string Parte, string HashDocumento)>(
                            @"SELECT Parte, HashDocumento FROM CVC_ContratoFirma WHERE IdContrato = @id;", new { id = idContrato }, tx)).ToList();
                        // Each party signs at most once per contract; the party comparison ignores
                        // case.
                        if (hashesPrevios.Any(p => string.Equals(p.Parte, parte, StringComparison.OrdinalIgnoreCase)))
                        {
                            tx.Rollback();
                            return Falla($"La parte '{parte}' ya firmó este contrato.");
                        }

                        // Ruta de respaldo en disco: una carpeta por contrato.
                        var carpeta = IPath.Combine(RutaBase, idContrato.ToString());
                        var rutaCanonica = IPath.Combine(carpeta, $"id_contrato_{idContrato}.rtf");
                        // The first non-empty hash among existing signatures is the frozen version
                        // that later signers must reuse.
                        var hashPrevio = hashesPrevios.Select(p => p.HashDocumento).FirstOrDefault(h => !string.IsNullOrEmpty(h));

                        byte[] bytesDoc;
                        // A later signer never re-renders the document. The stored path is tried
                        // first, then the canonical path; the bytes must match the hash of the
                        // earlier signature.
                        if (hashesPrevios.Count > 0)
                        {
                            if (string.IsNullOrEmpty(hashPrevio))
                            {
                                tx.Rollback();
                                return Falla(MsgDocumentoFaltante);
                            }
                            var docPrevio = await LeerConHashAsync(fila.Ruta ?? rutaCanonica, fila.Respaldo, hashPrevio);
                            if (docPrevio == null)
                            {
                                // falta el documento firmado -> se restaura desde el respaldo, no se relanza.
                                tx.Rollback();
                                return Falla(MsgDocumentoFaltante);
                            }
                            bytesDoc = docPrevio;
                            // Copies the verified bytes into the database only when that copy is
                            // empty, so an existing database copy is never overwritten.
                            if (fila.Respaldo == null || fila.Respaldo.Length == 0)
                            {
                                // Completa el respaldo en BD con el documento ya congelado.
                                await conn.ExecuteAsync(
                                    @"UPDATE CVC_Contrato SET RtfPrueba = @doc, HashSHA256 = @h WHERE IdContrato = @id;",
                                    new { doc = bytesDoc, h = hashPrevio, id = idContrato }, tx);
                            }
                        }
                        else
                        {
                            // Primera firma: se genera el documento canónico congelado a la fecha actual.
                            var congelado = DateTime.Now;
                            // The frozen timestamp is passed to the renderer and stored as
                            // FechaGeneracion, so the document shows a fixed date. The stored
                            // bytes are the UTF-8 encoding of the returned HTML.
                            var htmlCanonico = await _pdf.RenderHtmlAsync(idContrato, false, congelado);
                            if (string.IsNullOrEmpty(htmlCanonico))
                            {
                                tx.Rollback();
                                return Falla("No se pudo generar el documento del contrato.");
                            }
                            bytesDoc = Encoding.UTF8.GetBytes(htmlCanonico);
                            var hashCanonico = Convert.ToHexString(SHA256.HashData(bytesDoc));

                            // Respalda el documento en disco. Best effort: si no se puede
                            // escribir no se aborta la transacción; queda el respaldo en BD.
                            try
                            {
                                // The disk write happens before the database update and is not
                                // undone on rollback. Readers still check every file against the
                                // hash before using it.
                                System.IO.Directory.CreateDirectory(carpeta);
                                await IFile.WriteAllBytesAsync(rutaCanonica, bytesDoc);
                            }
                            catch (Exception ex)
                            {
                                _logger.LogError(ex, "No se pudo respaldar el documento del contrato {IdContrato}.", idContrato);
                            }

                            // Path, bytes, hash and generation time are written together inside
                            // the transaction, so the row holds all of them or none.
                            await conn.ExecuteAsync(
                                @"UPDATE CVC_Contrato SET Ruta = @p, RtfPrueba = @doc, HashSHA256 = @h, FechaGeneracion = @f
                                  WHERE IdContrato = @id;",
                                new { p = rutaCanonica, doc = bytesDoc, h = hashCanonico, f = congelado, id = idContrato }, tx);
                        }

                        // Recomputed from the bytes actually signed. For a later signer those
                        // bytes already matched hashPrevio, so this check keeps one hash for all
                        // rows of a contract.
                        var hashDoc = Convert.ToHexString(SHA256.HashData(bytesDoc));
                        if (!string.IsNullOrEmpty(hashPrevio) && !hashPrevio.Equals(hashDoc, StringComparison.OrdinalIgnoreCase))
                        {
                            tx.Rollback();
                            return Falla("El documento ya cambió; no se puede firmar un contrato ya lacrado.");
                        }

                        // --- 3d. Firma RSA-SHA256 ---
                        byte[] firmaBytes;
                        try
                        {
                            // PKCS#1 v1.5 over SHA-256 of the whole document; VerificarAsync
                            // checks with the same padding and hash.
                            firmaBytes = rsaKey.SignData(bytesDoc, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                        }
                        catch (Exception ex)
                        {
                            _logger.LogError(ex, "C3.03: falló la firma RSA del contrato {IdContrato}.", idContrato);
                            tx.Rollback();
                            return Falla("No fue posible firmar el documento.");
                        }

                        // The returned DTO copies the inserted values, with its id filled in after
                        // the insert. Blank RFC or name become null, matching the columns.
                        var firma = new ContratoFirmaDto
                        {
                            IdContrato = idContrato,
                            Parte = parte,
                            RfcFirmante = string.IsNullOrWhiteSpace(rfcCert) ? null : rfcCert,
                            NombreFirmante = string.IsNullOrWhiteSpace(nombreCert) ? null : nombreCert,
                            NumeroSerieCert = serie,
                            HashDocumento = hashDoc,
                            FechaFirma = DateTime.Now,
                            CertNotAfter = cert.NotAfter
                        };

                        // OUTPUT INSERTED.IdFirma returns the new id in the same round trip. The
                        // signature and the certificate DER are stored as Base64 text, which
                        // VerificarAsync decodes.
                        firma.IdFirma = await conn.ExecuteScalarAsync<int>(
                            @"INSERT INTO CVC_ContratoFirma
      (IdContrato, Parte, RfcFirmante, NombreFirmante, NumeroSerieCert, HashDocumento, FirmaBytes, CertificadoDer, CertNotAfter, FechaFirma)
OUTPUT INSERTED.IdFirma
VALUES (@IdContrato, @Parte, @Rfc, @Nombre, @Serial, @Hash, @Firma, @Cert, @NotAfter, @FechaFirma);",
                            new
                            {
                                IdContrato = idContrato,
                                Parte = parte,
                                Rfc = firma.RfcFirmante,
                                Nombre = firma.NombreFirmante,
                                Serial = serie,
                                Hash = hashDoc,
                                Firma = Convert.ToBase64String(firmaBytes),
                                Cert = Convert.ToBase64String(cert.RawData),
                                NotAfter = cert.NotAfter,
                                FechaFirma = firma.FechaFirma
                            }, tx);

                        var revocacion = cadena.RevocacionVerificada ? "SIN excepciones" : "CON excepciones de revocación";
                        await conn.ExecuteAsync(@"
INSERT INTO CVC_HistorialContrato (IdContrato, Fecha, Evento, Detalle, Usuario)
VALUES (@id, GETDATE(), 'FIRMA_CERTIFICADO', @d, @u);",
                            new
                            {
                                id = idContrato,
                                d = Recortar($"Firmó el contrato la parte {parte} ({rfcCert}) con certificado {serie}, cadena validada {revocacion}"),
                                u = usuario
                            }, tx);

                        // Cierra el contrato sólo cuando ya firmaron las dos partes.
                        var todasCapturadas = hashesPrevios.Select(p => p.Parte.ToUpperInvariant()).Append(parte).Distinct().Count() >= 2;
                        // Only a contract read as CREADO becomes FIRMADO; EMITIDO or RENOVADO
                        // contracts keep their status after both signatures.
                        if (todasCapturadas && estatusTx == "CREADO")
                        {
                            await conn.ExecuteAsync(
                                @"UPDATE CVC_Contrato SET Estatus = 'FIRMADO' WHERE IdContrato = @id;",
                                new { id = idContrato }, tx);
                            await conn.ExecuteAsync(@"
INSERT INTO CVC_HistorialContrato (IdContrato, Fecha, Evento, Detalle, Usuario)
VALUES (@id, GETDATE(), 'CONTRATO_FIRMADO', @d, @u);",
                                new { id = idContrato, d = "Contrato firmado por ambas partes.", u = usuario }, tx);
                        }

                        // The signature row, the history rows, the status change and the frozen
                        // document become visible together only here.
                        tx.Commit();
                        return new FirmaResultado { Ok = true, Firma = firma };
                    }
                    catch (Exception ex)
                    {
                        // The rollback may throw if the transaction is already finished, so its
                        // error is ignored to keep the original exception for the log.
                        try { tx.Rollback(); } catch { }
                        _logger.LogError(ex, "C3.03: falló la transacción de firma del contrato {IdContrato}.", idContrato);
                        return Falla("No se pudo registrar la firma del contrato.");
                    }
                }
            }
            finally
            {
                cert.Dispose();
            }
        }

        /// <summary>
        /// Ok true means the check ran, not that it passed; the individual flags and Mensaje give
        /// the verdict. Ok false means the row was missing or an unexpected error occurred.
        /// </summary>
        public async Task<VerificacionResultado> VerificarAsync(int idFirma)
        {
            using var cnn = _db.OpenConnection();
            // LEFT JOIN keeps a signature whose contract row is gone; Ruta and RtfPrueba are then
            // null and the document counts as missing.
            var f = await cnn.QueryFirstOrDefaultAsync(
                @"SELECT F.IdFirma, F.IdContrato, F.Parte, F.RfcFirmante, F.NombreFirmante, F.NumeroSerieCert,
                         F.CertificadoDer, F.FirmaBytes, F.HashDocumento, F.FechaFirma, F.CertNotAfter,
                         C.Ruta, C.RtfPrueba
                  FROM CVC_ContratoFirma F
                  LEFT JOIN CVC_Contrato C ON C.IdContrato = F.IdContrato
                  WHERE F.IdFirma = @id;", new { id = idFirma });
            if (f == null)
            {
                return new VerificacionResultado { Ok = false, Mensaje = "Firma no encontrada." };
            }

            // Built before the try block so the error result can still return the signature
            // details.
            var dto = new ContratoFirmaDto
            {
                IdFirma = (int)f.IdFirma,
                IdContrato = (int)f.IdContrato,
                Parte = (string)f.Parte,
                RfcFirmante = (string?)f.RfcFirmante,
                NombreFirmante = (string?)f.NombreFirmante,
                NumeroSerieCert = (string?)f.NumeroSerieCert,
                HashDocumento = (string?)f.HashDocumento,
                FechaFirma = (DateTime)f.FechaFirma,
                CertNotAfter = (DateTime?)f.CertNotAfter
            };

            try
            {
                // Re-lee el documento por ruta/respaldo cotejándolo con el hash de la fila.
                string hash = (string?)f.HashDocumento ?? "";
                string? ruta = f.Ruta;
                byte[]? respaldo = f.RtfPrueba;
                byte[]? docBytes;
                // Without a stored hash nothing can be checked against it, so no bytes are
                // trusted.
                if (hash.Length == 0)
                {
                    docBytes = null;
                }
                else
                {
                    docBytes = await LeerConHashAsync(ruta, respaldo, hash);
                }

                var archivoAlterado = false;
                if (docBytes == null)
                {
                    // The file exists but neither it nor the database copy matched the hash. This
                    // is reported as tampering, and the certificate checks still run.
                    if (!string.IsNullOrWhiteSpace(ruta) && IFile.Exists(ruta))
                    {
                        archivoAlterado = true;
                    }
                    else
                    {
                        // Nothing to check against, so all four flags are false and the
                        // certificate is not inspected.
                        return new VerificacionResultado
                        {
                            Ok = true,
                            IntegridadValida = false,
                            FirmaValida = false,
                            CertificadoVigente = false,
                            CadenaValida = false,
                            Firma = dto,
                            Mensaje = "No se encontró el documento firmado; no es posible verificar la firma."
                        };
                    }
                }
                var integridad = docBytes != null;

                bool firmaValida = false;
                bool vigenteEnFirma = false;
                bool cadenaValida = false;
                string? errorCadena = null;

                string? certBase64 = f.CertificadoDer;
                if (!string.IsNullOrEmpty(certBase64))
                {
                    // A signature row with no stored certificate leaves every certificate flag
                    // false.
                    var cert = new X509Certificate2(Convert.FromBase64String(certBase64));
                    try
                    {
                        using var rsa = cert.GetRSAPublicKey();
                        string? firmaBase64 = f.FirmaBytes;
                        // The signature check needs all three: verified bytes, an RSA public key
                        // and a stored signature. Otherwise firmaValida stays false.
                        if (docBytes != null && rsa != null && !string.IsNullOrEmpty(firmaBase64))
                        {
                            firmaValida = rsa.VerifyData(docBytes, Convert.FromBase64String(firmaBase64), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                        }

                        // Vigencia y cadena contra la FechaFirma.
                        var fechaFirma = dto.FechaFirma;
                        // Validity is judged at FechaFirma, not today, so a certificate that has
                        // since expired still verifies for older signatures.
                        vigenteEnFirma = fechaFirma >= cert.NotBefore && fechaFirma <= cert.NotAfter;
                        var cadena = ValidadorEFirmaSat.ValidarCadena(cert, fechaFirma, false);
                        cadenaValida = cadena.Ok;
                        errorCadena = cadena.Error;
                    }
                    finally
                    {
                        cert.Dispose();
                    }
                }

                // The message reports the first failure in this order: integrity, then signature,
                // then chain. The validity flag is returned but does not change the message.
                var mensaje = integridad && firmaValida && cadenaValida ? "Verificado"
                    : !integridad ? (archivoAlterado ? "Firma inválida o documento alterado" : "No se encontró el documento firmado.")
                    : !firmaValida ? "Firma inválida o hash no coincide"
                    : "Cadena del certificado no válida: " + (errorCadena ?? "El certificado no tenía vigencia ni cadena válidas a la fecha de la firma.");

                return new VerificacionResultado
                {
                    Ok = true,
                    IntegridadValida = integridad,
                    FirmaValida = firmaValida,
                    CertificadoVigente = vigenteEnFirma,
                    CadenaValida = cadenaValida,
                    Firma = dto,
                    Mensaje = mensaje
                };
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "C3.03: error verificando la firma {IdFirma}.", idFirma);
                return new VerificacionResultado { Ok = false, Firma = dto, Mensaje = "No fue posible verificar la firma." };
            }
        }

        /// <summary>
        /// Every rejection in FirmarAsync goes through here, so callers only read Ok and Error.
        /// </summary>
        private static FirmaResultado Falla(string msg)
        {
            return new FirmaResultado { Ok = false, Error = msg };
        }

        /// <summary>
        /// Example: a 620-character string is cut to its first 500 characters; shorter strings are
        /// returned unchanged.
        /// </summary>
        private static string Recortar(string s)
        {
            return s.Length > 500 ? s.Substring(0, 500) : s;
        }

        /// <summary>
        /// Shows the serial as text when its bytes are all printable ASCII. Example: hex serial
        /// "3330" gives bytes 0x33 0x30, shown as "30". Odd-length hex, a decoding error or any
        /// byte outside 32–126 falls back to the raw hex serial.
        /// </summary>
        private static string FormatearSerie(X509Certificate2 cert)
        {
            try
            {
                var bytes = Convert.FromHexString(cert.SerialNumber);
                var texto = Encoding.ASCII.GetString(bytes);
                if (texto.All(ch => ch >= 32 && ch < 127))
                {
                    return texto;
                }
            }
            catch
            {
            }
            return cert.SerialNumber;
        }
    }
}
