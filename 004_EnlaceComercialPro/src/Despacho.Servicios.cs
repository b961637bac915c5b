internal static partial class Despacho
{
    /// <summary>
    /// Sends one string to one of nine parsing or lookup services and returns that service's
    /// integer unchanged. Any other selector, including 0 or a negative value, parses the text
    /// itself with int.Parse. For example, "42" with selector 10 gives 42, "abc" throws
    /// FormatException, "9999999999" throws OverflowException and null throws
    /// ArgumentNullException.
    /// </summary>
    internal static int EnteroDeTexto(string text, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoInternet.PuertoPortal(text),
        2 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.PuertoHttps(text),
        3 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSeguridadPortal.SegundosEspera429(text),
        4 => hyb.bjzp(text),
        5 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMonitoreoSeguridad.Umbral(text),
        6 => SynoBex.Modulos.Personal.Servicios.CurpReglas.DigitoVerificador(text),
        7 => EnlaceComercialPro.Modulos.Personal.Servicios.DispmagFormato.DigitoNss(text),
        8 => SynoBex.Modulos.Personal.Servicios.SincroniaPersonal.Prioridad(text),
        9 => EnlaceComercialPro.Modulos.Crm.Servicios.Empresas.EmpresasRepository.OrdenSeveridad(text),
        _ => int.Parse(text),
    };

    /// <summary>
    /// Ignores the selector. EnumerateFiles yields paths lazily as the caller iterates, so with
    /// AllDirectories the subfolders are read during the loop rather than up front.
    /// </summary>
    internal static System.Collections.Generic.IEnumerable<string> EnumerarArchivos(string path, string pattern, System.IO.SearchOption option, int selector)
    => System.IO.Directory.EnumerateFiles(path, pattern, option);

    /// <summary>
    /// Ignores the selector and passes the three strings and the number to fig.amyi in the same
    /// order, returning its long as is.
    /// </summary>
    internal static long LargoOcultoFig(string value1, string value2, string value3, int number, int selector)
    => fig.amyi(value1, value2, value3, number);

    /// <summary>
    /// Ignores the selector. The eight values go to flr.aoap in their given order, and its task is
    /// handed back without being awaited here.
    /// </summary>
    internal static System.Threading.Tasks.Task<flr.flt> TareaOcultaFlrAsync(string text1, string text2, string text3, string text4, string text5, string text6, int number, string text7, int selector)
    => flr.aoap(text1, text2, text3, text4, text5, text6, number, text7);

    /// <summary>
    /// Selector 1 asks CodigoCuentaContabilidad.Candidatos for its list. Every other value, 0
    /// included, falls back to CarpetaProtegida.CuentasSql with the same two strings.
    /// </summary>
    internal static System.Collections.Generic.List<string> ListaCuentas(string first, string second, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Contabilidad.Servicios.CodigoCuentaContabilidad.Candidatos(first, second),
        _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaProtegida.CuentasSql(first, second),
    };

    /// <summary>
    /// Selector 1 reads through PolizasDatos.ColumnasAsync, and any other value goes to fjw.ankn.
    /// The connection is passed on as given, and this method neither opens nor disposes it.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<string>> ColumnasTablaAsync(Microsoft.Data.SqlClient.SqlConnection connection, string name, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Contabilidad.Datos.PolizasDatos.ColumnasAsync(connection, name),
        _ => fjw.ankn(connection, name),
    };

    /// <summary>
    /// Ignores the selector. The log callback reaches fjw.anko unchanged along with the connection
    /// and three strings.
    /// </summary>
    internal static System.Threading.Tasks.Task<fjw.fjx> ResultadoOcultoFjwAsync(Microsoft.Data.SqlClient.SqlConnection connection, string value1, string value2, string value3, System.Action<string> log, int selector)
    => fjw.anko(connection, value1, value2, value3, log);

    /// <summary>
    /// Ignores the selector and forwards both strings and the number to fjw.ankp, returning
    /// nothing.
    /// </summary>
    internal static void AccionOcultaFjw(string value1, string value2, int number, int selector)
    {
        fjw.ankp(value1, value2, number);
    }

    /// <summary>
    /// Ignores the selector. Each call creates a new RandomNumberGenerator that the caller owns and
    /// should dispose.
    /// </summary>
    internal static System.Security.Cryptography.RandomNumberGenerator CrearGeneradorAleatorio(int selector)
    => System.Security.Cryptography.RandomNumberGenerator.Create();

    /// <summary>
    /// Ignores the selector. WriteAllBytes creates the file or replaces an existing one completely,
    /// and it throws DirectoryNotFoundException if the folder is missing.
    /// </summary>
    internal static void EscribirBytesArchivo(string path, byte[] data, int selector)
    {
        System.IO.File.WriteAllBytes(path, data);
    }

    /// <summary>
    /// Reads the file's Windows access control rules, which only work on Windows. Changes to the
    /// returned object have no effect on the file until they are written back through EscribirAclArchivo.
    /// </summary>
    internal static System.Security.AccessControl.FileSecurity LeerAclArchivo(System.IO.FileInfo file, int selector)
    => System.IO.FileSystemAclExtensions.GetAccessControl(file);

    /// <summary>
    /// Writes the FileSecurity back onto the file. This is the second half of a read, modify and
    /// write cycle that starts with LeerAclArchivo.
    /// </summary>
    internal static void EscribirAclArchivo(System.IO.FileInfo file, System.Security.AccessControl.FileSecurity security, int selector)
    {
        System.IO.FileSystemAclExtensions.SetAccessControl(file, security);
    }

    /// <summary>
    /// Selector 1 encrypts with Windows DPAPI, and every other value decrypts, so a wrong selector
    /// attempts decryption instead of failing at the switch. Unprotect needs the same entropy and
    /// scope that Protect used, otherwise it throws CryptographicException. CurrentUser data can be
    /// read back only under the same user account.
    /// </summary>
    internal static byte[] ProteccionDpapi(byte[] data, byte[] entropy, System.Security.Cryptography.DataProtectionScope scope, int selector)
    => selector switch {
        1 => System.Security.Cryptography.ProtectedData.Protect(data, entropy, scope),
        _ => System.Security.Cryptography.ProtectedData.Unprotect(data, entropy, scope),
    };

    /// <summary>
    /// Builds an Index counted from the start, so 3 means position 3 and not ^3. A negative value
    /// throws ArgumentOutOfRangeException.
    /// </summary>
    internal static System.Index IndiceDesdeInicio(int value, int selector)
    => new System.Index(value);

    /// <summary>
    /// Selector 1 yields index..^0, running from the index to the end. Other values yield 0..index,
    /// which stops before the index. For example, on "abcdef" with index 3, selector 1 slices "def"
    /// and the others slice "abc".
    /// </summary>
    internal static System.Range RangoDeIndice(System.Index index, int selector)
    => selector switch {
        1 => new System.Range(index, new System.Index(0, fromEnd: true)),
        _ => new System.Range(default(System.Index), index),
    };

    /// <summary>
    /// Parses one mailbox, with or without a display name. Malformed text throws MimeKit's
    /// ParseException, so callers wanting a soft failure must catch it.
    /// </summary>
    internal static MimeKit.MailboxAddress ParsearBuzonCorreo(string address, int selector)
    => MimeKit.MailboxAddress.Parse(address);

    /// <summary>
    /// Parses a MIME type string such as "application/pdf; name=x.pdf" into its type, subtype and
    /// parameters. Invalid text throws ParseException.
    /// </summary>
    internal static MimeKit.ContentType ParsearTipoMime(string text, int selector)
    => MimeKit.ContentType.Parse(text);

    /// <summary>
    /// Selector 1 returns the maximum, and other values return the sum. For {2, 5, 3} that gives 5
    /// or 10. On an empty sequence Max throws InvalidOperationException while Sum returns 0. Sum is
    /// checked, so a total past int.MaxValue throws OverflowException.
    /// </summary>
    internal static int MaximoOSuma(System.Collections.Generic.IEnumerable<int> values, int selector)
    => selector switch {
        1 => System.Linq.Enumerable.Max(values),
        _ => System.Linq.Enumerable.Sum(values),
    };

    /// <summary>
    /// Ignores the selector and uses the == that SqlInstance defines: member-wise equality for a
    /// record, otherwise reference equality.
    /// </summary>
    internal static bool IgualInstanciaSql(EnlaceComercialPro.Services.SqlDiscoveryService.SqlInstance left, EnlaceComercialPro.Services.SqlDiscoveryService.SqlInstance right, int selector)
    => left == right;

    /// <summary>
    /// Uses the same == comparison as IgualInstanciaSql, applied to two SqlTestResult values.
    /// </summary>
    internal static bool IgualPruebaSql(EnlaceComercialPro.Services.SqlDiscoveryService.SqlTestResult left, EnlaceComercialPro.Services.SqlDiscoveryService.SqlTestResult right, int selector)
    => left == right;

    /// <summary>
    /// Uses the same == comparison as IgualInstanciaSql, applied to SeedOptions.
    /// </summary>
    internal static bool IgualOpcionesSemilla(EnlaceComercialPro.Services.StateFileSeeder.SeedOptions left, EnlaceComercialPro.Services.StateFileSeeder.SeedOptions right, int selector)
    => left == right;

    /// <summary>
    /// Uses the same == comparison as IgualInstanciaSql, applied to SeedResult.
    /// </summary>
    internal static bool IgualResultadoSemilla(EnlaceComercialPro.Services.StateFileSeeder.SeedResult left, EnlaceComercialPro.Services.StateFileSeeder.SeedResult right, int selector)
    => left == right;

    /// <summary>
    /// Ignores the selector and returns PermisoClaims.Tokens for the user as a read-only list.
    /// </summary>
    internal static System.Collections.Generic.IReadOnlyList<string> TokensPermiso(System.Security.Claims.ClaimsPrincipal user, int selector)
    => EnlaceComercialPro.Helpers.PermisoClaims.Tokens(user);

    /// <summary>
    /// Ignores the selector and leaves the permission decision for the tablero to
    /// TablerosCatalogo.Puede.
    /// </summary>
    internal static bool PuedeVerTablero(System.Security.Claims.ClaimsPrincipal user, EnlaceComercialPro.Services.Tablero tablero, int selector)
    => EnlaceComercialPro.Services.TablerosCatalogo.Puede(user, tablero);

    /// <summary>
    /// Selector 1 creates the file, or truncates it to zero length if it exists, and opens it for
    /// writing. Any other value opens it read-only and throws FileNotFoundException if it is
    /// absent. The caller owns the stream and must dispose it to release the file handle.
    /// </summary>
    internal static System.IO.FileStream AbrirOCrearArchivo(string path, int selector)
    => selector switch {
        1 => System.IO.File.Create(path),
        _ => System.IO.File.OpenRead(path),
    };

    /// <summary>
    /// Returns the unmanaged, marshaled size in bytes, which can differ from the managed size.
    /// Types that cannot be marshaled, such as generic types, throw ArgumentException.
    /// </summary>
    internal static int TamanoNoAdministrado(System.Type type, int selector)
    => System.Runtime.InteropServices.Marshal.SizeOf(type);

    /// <summary>
    /// Allocates size bytes of unmanaged memory that are not zeroed. A typical size comes from
    /// TamanoNoAdministrado. The pointer must be released exactly once through LiberarMemoriaNativa, or the memory stays allocated.
    /// </summary>
    internal static nint ReservarMemoriaNativa(int size, int selector)
    => System.Runtime.InteropServices.Marshal.AllocHGlobal(size);

    /// <summary>
    /// Expects a pointer from ReservarMemoriaNativa that has not yet been freed. A zero pointer is ignored by
    /// FreeHGlobal.
    /// </summary>
    internal static void LiberarMemoriaNativa(nint pointer, int selector)
    {
        System.Runtime.InteropServices.Marshal.FreeHGlobal(pointer);
    }

    /// <summary>
    /// Ignores the selector. The four strings and the verifier callback, which takes two byte
    /// arrays and returns a bool, are handed to ManifiestoActualizacion.Verificar unchanged.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Plataforma.Servicios.ManifiestoActualizacion.Resultado VerificarManifiesto(string text1, string text2, string text3, string text4, System.Func<byte[], byte[], bool> verifier, int selector)
    => EnlaceComercialPro.Modulos.Plataforma.Servicios.ManifiestoActualizacion.Verificar(text1, text2, text3, text4, verifier);

    /// <summary>
    /// Ignores the selector and returns the installer file name that
    /// CarpetaActualizacion.NombreInstalador builds from the version.
    /// </summary>
    internal static string NombreInstaladorVersion(System.Version version, int selector)
    => EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaActualizacion.NombreInstalador(version);

    /// <summary>
    /// Extracts the signer certificate embedded in a signed file. A file without an embedded
    /// signature throws CryptographicException.
    /// </summary>
    internal static System.Security.Cryptography.X509Certificates.X509Certificate CertificadoDeFirmado(string path, int selector)
    => System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(path);

    /// <summary>
    /// Ignores the selector and returns ResolverAsync's pair of a client and a flag as an unawaited
    /// task.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<EnlaceComercialPro.Services.WhatsAppClienteResolver.ClienteWa, bool>> ResolverClienteWhatsAppAsync(Microsoft.Data.SqlClient.SqlConnection connection, string value, int selector)
    => EnlaceComercialPro.Services.WhatsAppClienteResolver.ResolverAsync(connection, value);

    /// <summary>
    /// Ignores the selector and turns the text into Partida items through
    /// VisionPedidoExtractor.Parse.
    /// </summary>
    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Ventas.Servicios.VisionPedidoExtractor.Partida> PartidasPedidoVision(string text, int selector)
    => EnlaceComercialPro.Modulos.Ventas.Servicios.VisionPedidoExtractor.Parse(text);

    /// <summary>
    /// Ignores the selector. The request, configuration and company context all go to
    /// NumeroParaEnviarAsync, which picks the number.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> NumeroWhatsAppEnvioAsync(Microsoft.AspNetCore.Http.HttpContext context, Microsoft.Extensions.Configuration.IConfiguration configuration, EnlaceComercialPro.Services.ICompanyContext company, int selector)
    => EnlaceComercialPro.Services.WhatsAppNumeros.NumeroParaEnviarAsync(context, configuration, company);

    /// <summary>
    /// Selector 1 splits with WhatsAppNumeros.DividirPorNumero, and any other value uses
    /// WhatsAppWebhookLotes.DividirPorNumero. Both return string pairs, so a wrong selector still
    /// compiles.
    /// </summary>
    internal static System.Collections.Generic.List<System.ValueTuple<string, string>> DividirPorNumeroWhatsApp(string text, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Services.WhatsAppNumeros.DividirPorNumero(text),
        _ => EnlaceComercialPro.Services.WhatsAppWebhookLotes.DividirPorNumero(text),
    };

    /// <summary>
    /// Calls the evaluator once per match and puts its return value in place of that match. No
    /// timeout is passed, so the default regex timeout applies.
    /// </summary>
    internal static string ReemplazarRegex(string input, string pattern, System.Text.RegularExpressions.MatchEvaluator evaluator, int selector)
    => System.Text.RegularExpressions.Regex.Replace(input, pattern, evaluator);

    /// <summary>
    /// Creates a new RSA key of keySize bits, for example 2048. Sizes the platform does not support
    /// throw CryptographicException, and the caller disposes the key.
    /// </summary>
    internal static System.Security.Cryptography.RSA CrearLlaveRsa(int keySize, int selector)
    => System.Security.Cryptography.RSA.Create(keySize);

    /// <summary>
    /// Returns PKCS#1 v1.5 signature padding, ignoring the selector.
    /// </summary>
    internal static System.Security.Cryptography.RSASignaturePadding RellenoPkcs1(int selector)
    => System.Security.Cryptography.RSASignaturePadding.Pkcs1;

    /// <summary>
    /// Builds an authority key identifier from the issuer certificate. The two flags choose whether
    /// its key identifier and its issuer name plus serial number are copied in.
    /// </summary>
    internal static System.Security.Cryptography.X509Certificates.X509AuthorityKeyIdentifierExtension IdentificadorAutoridadX509(System.Security.Cryptography.X509Certificates.X509Certificate2 certificate, bool includeKeyIdentifier, bool includeIssuerAndSerial, int selector)
    => System.Security.Cryptography.X509Certificates.X509AuthorityKeyIdentifierExtension.CreateFromCertificate(certificate, includeKeyIdentifier, includeIssuerAndSerial);

    /// <summary>
    /// Selector 1 tests whether left is earlier, and the others test whether it is later. Equal
    /// instants give false either way. The comparison uses UTC instants, so 10:00+00:00 is earlier
    /// than 09:00-02:00, which is 11:00 UTC.
    /// </summary>
    internal static bool CompararInstantes(System.DateTimeOffset left, System.DateTimeOffset right, int selector)
    => selector switch {
        1 => left < right,
        _ => left > right,
    };

    /// <summary>
    /// Returns a new certificate bound to the key and leaves the input certificate as it was. A key
    /// that does not match the certificate's public key throws.
    /// </summary>
    internal static System.Security.Cryptography.X509Certificates.X509Certificate2 CertificadoConLlaveRsa(System.Security.Cryptography.X509Certificates.X509Certificate2 certificate, System.Security.Cryptography.RSA key, int selector)
    => System.Security.Cryptography.X509Certificates.RSACertificateExtensions.CopyWithPrivateKey(certificate, key);

    /// <summary>
    /// Ignores the selector and returns whatever certificate HttpsCertManager.GetOrCreateServerCert
    /// supplies.
    /// </summary>
    internal static System.Security.Cryptography.X509Certificates.X509Certificate2 CertificadoServidorHttps(int selector)
    => EnlaceComercialPro.Services.Security.HttpsCertManager.GetOrCreateServerCert();

    /// <summary>
    /// Uses the same == comparison as IgualInstanciaSql, applied to OwnershipDef.
    /// </summary>
    internal static bool IgualDefPropiedad(EnlaceComercialPro.Services.Security.OwnershipDef left, EnlaceComercialPro.Services.Security.OwnershipDef right, int selector)
    => left == right;

    /// <summary>
    /// Ignores the selector. The nullable id comes straight from OwnershipPolicy.ClienteIdClaim.
    /// </summary>
    internal static System.Nullable<long> ClienteIdDeClaims(System.Security.Claims.ClaimsPrincipal user, int selector)
    => EnlaceComercialPro.Services.Security.OwnershipPolicy.ClienteIdClaim(user);

    /// <summary>
    /// Ignores the selector. The clienteId may be null and reaches EvaluateCliente unchanged.
    /// </summary>
    internal static EnlaceComercialPro.Services.Security.OwnershipResult EvaluarPropiedadCliente(System.Security.Claims.ClaimsPrincipal user, System.Nullable<long> clienteId, int selector)
    => EnlaceComercialPro.Services.Security.OwnershipPolicy.EvaluateCliente(user, clienteId);

    /// <summary>
    /// Returns the category of one UTF-16 unit, so half of a surrogate pair reports Surrogate
    /// rather than the category of the full code point.
    /// </summary>
    internal static System.Globalization.UnicodeCategory CategoriaUnicode(char character, int selector)
    => System.Globalization.CharUnicodeInfo.GetUnicodeCategory(character);

    /// <summary>
    /// Ignores the selector. A null value goes to ProductoSugeridor.IvaPct as is.
    /// </summary>
    internal static System.Nullable<decimal> IvaPctProducto(System.Nullable<decimal> value, int selector)
    => EnlaceComercialPro.Services.Productos.ProductoSugeridor.IvaPct(value);

    /// <summary>
    /// Ignores the selector and passes the word array, candidate and two strings to Puntuar in
    /// order, returning its integer score.
    /// </summary>
    internal static int PuntuarProducto(string[] words, EnlaceComercialPro.Services.Productos.ProductoCandidato candidate, string text1, string text2, int selector)
    => EnlaceComercialPro.Services.Productos.ProductoSugeridor.Puntuar(words, candidate, text1, text2);

    /// <summary>
    /// Ignores the selector and forwards both integers and the flag to ProductoSugeridor.Confianza.
    /// </summary>
    internal static int ConfianzaProducto(int value1, int value2, bool flag, int selector)
    => EnlaceComercialPro.Services.Productos.ProductoSugeridor.Confianza(value1, value2, flag);

    /// <summary>
    /// Ignores the selector and returns the text that MovilMotivoSesion.Mensaje builds from the
    /// four arguments.
    /// </summary>
    internal static string MensajeMotivoSesionMovil(string text, bool flag, int value1, int value2, int selector)
    => EnlaceComercialPro.Modulos.Plataforma.Servicios.MovilMotivoSesion.Mensaje(text, flag, value1, value2);

    /// <summary>
    /// Selector 1 uses QueryFirstAsync, which throws InvalidOperationException when there are no
    /// rows. Other values use QueryFirstOrDefaultAsync, which gives null instead. Rows past the
    /// first are ignored. Null timeout and command type keep Dapper's defaults.
    /// </summary>
    internal static System.Threading.Tasks.Task<object> ConsultarPrimeraFilaAsync(System.Data.IDbConnection connection, string sql, object parameters, System.Data.IDbTransaction transaction, System.Nullable<int> commandTimeout, System.Nullable<System.Data.CommandType> commandType, int selector)
    => selector switch {
        1 => Dapper.SqlMapper.QueryFirstAsync(connection, sql, parameters, transaction, commandTimeout, commandType),
        _ => Dapper.SqlMapper.QueryFirstOrDefaultAsync(connection, sql, parameters, transaction, commandTimeout, commandType),
    };

    /// <summary>
    /// Marks authentication as succeeded with the given ticket's principal.
    /// </summary>
    internal static Microsoft.AspNetCore.Authentication.AuthenticateResult AutenticacionExitosa(Microsoft.AspNetCore.Authentication.AuthenticationTicket ticket, int selector)
    => Microsoft.AspNetCore.Authentication.AuthenticateResult.Success(ticket);

    /// <summary>
    /// Reports that this scheme produced no identity but also did not fail, so the request stays
    /// anonymous unless another scheme signs it in.
    /// </summary>
    internal static Microsoft.AspNetCore.Authentication.AuthenticateResult AutenticacionSinResultado(int selector)
    => Microsoft.AspNetCore.Authentication.AuthenticateResult.NoResult();

    /// <summary>
    /// Reports a failed authentication carrying the message, which is distinct from NoResult in
    /// AutenticacionFallida.
    /// </summary>
    internal static Microsoft.AspNetCore.Authentication.AuthenticateResult AutenticacionFallida(string failureMessage, int selector)
    => Microsoft.AspNetCore.Authentication.AuthenticateResult.Fail(failureMessage);

    /// <summary>
    /// Selectors 1 to 4 go to four message and header builders, with 2 and 3 both in
    /// ReglasCanalizacion for the enforced and report-only Csp forms. Any other value reaches
    /// MovilAuthDefaults.MensajeSesion.
    /// </summary>
    internal static string TextoDeTextoYBandera(string text, bool flag, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.PasoServicioBorrado(text, flag),
        2 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.Csp(text, flag),
        3 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.CspReportOnly(text, flag),
        4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.MsgContabilidad(text, flag),
        _ => EnlaceComercialPro.Services.Movil.MovilAuthDefaults.MensajeSesion(text, flag),
    };

    /// <summary>
    /// Ignores the selector. The connection, user id, registry and configuration go to
    /// MovilUsuarios.CargarAsync unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Services.Movil.MovilUsuarioInfo> CargarUsuarioMovilAsync(Microsoft.Data.SqlClient.SqlConnection connection, int userId, EnlaceComercialPro.Services.BridgePoolRegistry registry, Microsoft.Extensions.Configuration.IConfiguration configuration, int selector)
    => EnlaceComercialPro.Services.Movil.MovilUsuarios.CargarAsync(connection, userId, registry, configuration);

    /// <summary>
    /// Selector 1 asks ReglasCanalizacion.EsRechazoApiReportable, and any other value asks
    /// MovilAuthCache.aqyb.
    /// </summary>
    internal static bool ReglaDeEntero(int value, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.EsRechazoApiReportable(value),
        _ => EnlaceComercialPro.Services.Movil.MovilAuthCache.ShouldUpdateLastUse(value),
    };

    /// <summary>
    /// Ignores the selector and returns the claim list that MovilUsuarios.Claims builds from the
    /// info and the number.
    /// </summary>
    internal static System.Collections.Generic.List<System.Security.Claims.Claim> ClaimsUsuarioMovil(EnlaceComercialPro.Services.Movil.MovilUsuarioInfo info, int value, int selector)
    => EnlaceComercialPro.Services.Movil.MovilUsuarios.Claims(info, value);

    /// <summary>
    /// Ignores the selector. The key, both integers and the claim list go to MovilAuthCache.aqya in
    /// that order.
    /// </summary>
    internal static void GuardarCacheAuthMovil(string key, int value1, int value2, System.Collections.Generic.List<System.Security.Claims.Claim> claims, int selector)
    {
        EnlaceComercialPro.Services.Movil.MovilAuthCache.Set(key, value1, value2, claims);
    }

    /// <summary>
    /// Writes the text to the response body as UTF-8. Once the body has started, the status and
    /// headers can no longer change.
    /// </summary>
    internal static System.Threading.Tasks.Task EscribirRespuestaTexto(Microsoft.AspNetCore.Http.HttpResponse response, string text, System.Threading.CancellationToken cancellationToken, int selector)
    => Microsoft.AspNetCore.Http.HttpResponseWritingExtensions.WriteAsync(response, text, cancellationToken);

    /// <summary>
    /// Adds inline middleware at the current pipeline position, so earlier registrations run first.
    /// Later middleware runs only if the delegate calls its next function.
    /// </summary>
    internal static Microsoft.AspNetCore.Builder.IApplicationBuilder UsarMiddlewareEnLinea(Microsoft.AspNetCore.Builder.IApplicationBuilder app, System.Func<Microsoft.AspNetCore.Http.HttpContext, System.Func<System.Threading.Tasks.Task>, System.Threading.Tasks.Task> middleware, int selector)
    => Microsoft.AspNetCore.Builder.UseExtensions.Use(app, middleware);

    /// <summary>
    /// Converts through PathString's implicit operator. "/api" works, while a non-empty value
    /// without a leading slash, such as "api", throws ArgumentException.
    /// </summary>
    internal static Microsoft.AspNetCore.Http.PathString RutaPathString(string path, int selector)
    => path;

    /// <summary>
    /// Runs the named scheme's handler whatever the default scheme is. A scheme that is not
    /// registered throws InvalidOperationException.
    /// </summary>
    internal static System.Threading.Tasks.Task<Microsoft.AspNetCore.Authentication.AuthenticateResult> AutenticarEsquemaAsync(Microsoft.AspNetCore.Http.HttpContext context, string scheme, int selector)
    => Microsoft.AspNetCore.Authentication.AuthenticationHttpContextExtensions.AuthenticateAsync(context, scheme);

    /// <summary>
    /// Ignores the selector and returns the path MovilDist.RutaApk builds from configuration and
    /// metadata.
    /// </summary>
    internal static string RutaApkMovil(Microsoft.Extensions.Configuration.IConfiguration configuration, EnlaceComercialPro.Services.Movil.MovilApkMeta meta, int selector)
    => EnlaceComercialPro.Services.Movil.MovilDist.RutaApk(configuration, meta);

    /// <summary>
    /// Selector 1 calls PersonalSchema.Aplicar, 2 calls Asegurar, and any other value, 0 included,
    /// calls Forzar. Each gets the same two strings and logger.
    /// </summary>
    internal static void AplicarEsquemaPersonal(string value1, string value2, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        switch (selector) {
            case 1: EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.Aplicar(value1, value2, logger); return;
            case 2: EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.Asegurar(value1, value2, logger); return;
            default: EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.Forzar(value1, value2, logger); return;
        }
    }

    /// <summary>
    /// Ignores the selector and returns the string list from BaseMaestra.MoverIdentidad, with the
    /// logger passed through.
    /// </summary>
    internal static System.Collections.Generic.List<string> MoverIdentidadMaestra(string value1, string value2, Microsoft.Extensions.Logging.ILogger logger, int selector)
    => EnlaceComercialPro.Services.Maestra.BaseMaestra.MoverIdentidad(value1, value2, logger);

    /// <summary>
    /// The eighth slot of the row is itself a five-item tuple, matching ValueTuple's shape of seven
    /// items plus a rest.
    /// </summary>
    internal static string TipoSqlDeColumna(System.ValueTuple<string, string, short, byte, byte, bool, bool, System.ValueTuple<object, object, string, string, string>> row, int selector)
    => EnlaceComercialPro.Services.Maestra.BaseMaestra.TipoSqlDeFila(row);

    /// <summary>
    /// Returns a delegate bound to ContarComerciales without calling it. The count is computed anew
    /// each time the delegate is invoked.
    /// </summary>
    internal static System.Func<int> LeerContadorComerciales(int selector)
    => EnlaceComercialPro.Services.Maestra.CentroEmpresas.ContarComerciales;

    /// <summary>
    /// Ignores the selector. The client, the three strings, the decimal total and the token go to
    /// SatConsultaCfdi.ConsultarAsync in order.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Services.Fiscal.EstatusCfdiSat> ConsultarEstatusCfdiSatAsync(System.Net.Http.HttpClient client, string value1, string value2, decimal total, string value3, System.Threading.CancellationToken cancellationToken, int selector)
    => EnlaceComercialPro.Services.Fiscal.SatConsultaCfdi.ConsultarAsync(client, value1, value2, total, value3, cancellationToken);

    /// <summary>
    /// Returns the named NIST P-256 curve, which CrearLlaveEcdsa takes to build a key.
    /// </summary>
    internal static System.Security.Cryptography.ECCurve CurvaP256(int selector)
    => System.Security.Cryptography.ECCurve.NamedCurves.nistP256;

    /// <summary>
    /// Creates a new ECDsa key pair on the given curve. The caller owns it and disposes it.
    /// </summary>
    internal static System.Security.Cryptography.ECDsa CrearLlaveEcdsa(System.Security.Cryptography.ECCurve curve, int selector)
    => System.Security.Cryptography.ECDsa.Create(curve);

    /// <summary>
    /// Returns a token that is never cancelled, for calls that must not be cut short.
    /// </summary>
    internal static System.Threading.CancellationToken TokenSinCancelacion(int selector)
    => System.Threading.CancellationToken.None;

    /// <summary>
    /// Ignores the selector and returns FirmarStart's long and two strings as one tuple.
    /// </summary>
    internal static System.ValueTuple<long, string, string> FirmarInicioEscritorio(string text1, string text2, string text3, int selector)
    => EnlaceComercialPro.Services.EscritorioRemoto.ErStartSigner.FirmarStart(text1, text2, text3);

    /// <summary>
    /// Ignores the selector and returns the object array from RoomRegistry.IceServers for the four
    /// strings.
    /// </summary>
    internal static object[] ServidoresIceEscritorio(string text1, string text2, string text3, string text4, int selector)
    => EnlaceComercialPro.Services.EscritorioRemoto.RoomRegistry.IceServers(text1, text2, text3, text4);

    /// <summary>
    /// Selectors 1 to 4 each run one schema check for configuration, Google or Microsoft mail
    /// accounts, or user permissions. Any other value runs ContabAcceso.AsegurarTablaAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task AsegurarEsquemaConexionAsync(Microsoft.Data.SqlClient.SqlConnection connection, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.AsegurarEsquemaAsync(connection),
        2 => EnlaceComercialPro.Modulos.Plataforma.Datos.CuentasCorreoOAuthDatos.AsegurarColumnasGoogleAsync(connection),
        3 => EnlaceComercialPro.Modulos.Plataforma.Datos.CuentasCorreoOAuthDatos.AsegurarColumnasMicrosoftAsync(connection),
        4 => EnlaceComercialPro.Modulos.Plataforma.Datos.UsuariosEsquemaDatos.AsegurarColumnaPermisosPersonalizadosAsync(connection),
        _ => EnlaceComercialPro.Services.Contabilidad.ContabAcceso.AsegurarTablaAsync(connection),
    };

    /// <summary>
    /// Selectors 1 to 18 each read one string value through its own data class, and several class
    /// names repeat with different readers. Selector 0 or any value above 18 reads
    /// EmpresaPropiaDatos.RfcPropioAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> DatoEmpresaAsync(System.Data.IDbConnection connection, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Ventas.Datos.PedidosCrearSdkDatos.ModulosSdkPermitidosAsync(connection),
        2 => EnlaceComercialPro.Modulos.Tms.Datos.TmsConciliacionDatos.RfcEmpresaAsync(connection),
        3 => EnlaceComercialPro.Modulos.Personal.Datos.ImssDatos.RegistroPatronalAsync(connection),
        4 => EnlaceComercialPro.Modulos.Personal.Datos.CumplimientoFiscalLecturaDatos.RfcEmpresaComercialAsync(connection),
        5 => EnlaceComercialPro.Modulos.Personal.Datos.SisubDatos.RegistroPatronalAsync(connection),
        6 => EnlaceComercialPro.Modulos.Nomina.Datos.MotorPrenominaDatos.VariableInfonavitSuspendeAsync(connection),
        7 => EnlaceComercialPro.Modulos.Nomina.Datos.MotorPrenominaDatos.VariableRetIsrSalMinAsync(connection),
        8 => EnlaceComercialPro.Modulos.Nomina.Datos.ReciboNominaPdfDatos.RegistroPatronalAsync(connection),
        9 => EnlaceComercialPro.Modulos.Nomina.Datos.NominaConsultaDatos.NombreEmpresaAsync(connection),
        10 => EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboFormatoDatos.EmpresaEmisoraAsync(connection),
        11 => EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboFormatoDatos.ColumnaFechaAsync(connection),
        12 => EnlaceComercialPro.Modulos.Ventas.Datos.RemisionPedidoDatos.EmpresaEmisoraAsync(connection),
        13 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasAddDatos.RfcEmpresaAsync(connection),
        14 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasXmlArchivoDatos.RutaXmlFisicaAsync(connection),
        15 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRequisitosDatos.PagoSegregadoAsync(connection),
        16 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasXmlArchivoDatos.RfcEmpresaAsync(connection),
        17 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasXmlArchivoDatos.RutaCfdiLorlerelAsync(connection),
        18 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasXmlArchivoDatos.ArchivoDatosAsync(connection),
        _ => EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaPropiaDatos.RfcPropioAsync(connection),
    };

    /// <summary>
    /// Selectors 1 to 14 each look up one string by key, such as a password hash, a configuration
    /// value or a file name. Any other value calls EmpresaPropiaDatos.DbContabilidadLigadaAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> TextoPorClaveAsync(System.Data.IDbConnection connection, string key, int selector)
    => selector switch {
        1 => EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaTotpDatos.HashPasswordAsync(connection, key),
        2 => EnlaceComercialPro.Modulos.Personal.Datos.ImssDatos.ConfigValorAsync(connection, key),
        3 => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.NombrePorNssAsync(connection, key),
        4 => EnlaceComercialPro.Modulos.Nomina.Datos.NominaReciboDatos.NombreEmpleadoAsync(connection, key),
        5 => EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.RutaPagoAsync(connection, key),
        6 => EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaPropiaDatos.LogoEmisorAsync(connection, key),
        7 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRecibidoDatos.DescripcionClaveProdServAsync(connection, key),
        8 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRecibidoDatos.NombreClaveUnidadAsync(connection, key),
        9 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasXmlArchivoDatos.XmlGuardadoAsync(connection, key),
        10 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasXmlArchivoDatos.NombreArchivoAsync(connection, key),
        11 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRequisitosDatos.EfosSituacionAsync(connection, key),
        12 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasAddDatos.RfcContabilidadAsync(connection, key),
        13 => EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaEnlace.ConfigAsync(connection, key),
        14 => EnlaceComercialPro.Modulos.Asistencia.Datos.AsistConfigDatos.ValorAsync(connection, key),
        _ => EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaPropiaDatos.DbContabilidadLigadaAsync(connection, key),
    };

    /// <summary>
    /// Ignores the selector. The connection, three strings and transaction go to
    /// BuscarCuentaClienteEnCatalogoAsync in order.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<string>> BuscarCuentaClienteAsync(Microsoft.Data.SqlClient.SqlConnection connection, string text1, string text2, string text3, Microsoft.Data.SqlClient.SqlTransaction transaction, int selector)
    => EnlaceComercialPro.Services.Contabilidad.ContabilidadPolizaHelpers.BuscarCuentaClienteEnCatalogoAsync(connection, text1, text2, text3, transaction);

    /// <summary>
    /// Converts to double, which can lose digits, since double holds about 15 to 17 significant
    /// digits. For example, 0.1m becomes the nearest binary fraction.
    /// </summary>
    internal static double DecimalADouble(decimal value, int selector)
    => (double)value;

    /// <summary>
    /// Because the argument is typed object, the one-argument overload is chosen, so an array fills
    /// only {0}. A format that names {1} throws FormatException.
    /// </summary>
    internal static string FormatoUnArgumento(string format, object argument, int selector)
    => string.Format(format, argument);

    /// <summary>
    /// Uses the same == comparison as IgualInstanciaSql, applied to EmpresasPropiasServicio.Resultado.
    /// </summary>
    internal static bool IgualResultadoEmpresasPropias(EnlaceComercialPro.Modulos.Ventas.Servicios.EmpresasPropiasServicio.Resultado left, EnlaceComercialPro.Modulos.Ventas.Servicios.EmpresasPropiasServicio.Resultado right, int selector)
    => left == right;

    /// <summary>
    /// Ignores the selector and returns RfcValidator.Validar's result for the given text.
    /// </summary>
    internal static EnlaceComercialPro.Services.RfcValidator.ResultadoValidacion ValidarRfcTexto(string rfc, int selector)
    => EnlaceComercialPro.Services.RfcValidator.Validar(rfc);
}
