/*
 * Reads one employer's data from the SUA database. LeerAsync first checks the folder with
 * ValidarCarpeta and takes one of two process-wide slots. It then copies SUA.MDB into a fresh temp
 * folder, writes the embedded script beside it and runs that script with 32-bit cscript. The
 * script queries the copy and writes each record as a tab-separated line, tagged PAT, ASE, MOV,
 * UMA, PRT or INP, to a UTF-16 text file. LeerAsync parses that file into a SuaDatos using the
 * lenient _dec, _int and _fecha helpers. Every failure returns (false, message, null) instead of
 * throwing.
 */
using System.Diagnostics;
using System.Text;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Lectura de la base local del SUA mediante un script ejecutado con cscript.
/// </summary>
public static class SuaLector {

    /// <summary>Ruta al SUA</summary>
    internal const String key_ruta = "IMSS_SUA_RUTA";
    /// <summary>Último cruce con el SUA.</summary>
    internal const String key_cruce_ultimo = "IMSS_SUA_CRUCE_ULTIMO";
    /// <summary>
    /// Passed to the script as its fourth argument and placed in the Jet connection string as the
    /// database password.
    /// </summary>
    private const String _PASSWORD_JET = "<SUA_JET_PASSWORD>";
    /// <summary>Nombre del archivo de la base del SUA.</summary>
    private const String _ARCHIVO_MDB = "SUA.MDB";

    #region Script VBS (se ejecuta en cscript; lee con OLE DB Jet 4.0)
    // Devuelve líneas con campos separados por tab.
    private const String _VBS = """

        var a = WScript.Arguments, mdb = a(0), out = a(1), rp = a(2);
        var fso = new ActiveXObject('Scripting.FileSystemObject');
        var f = fso.CreateTextFile(out, true, true);
        var cn = new ActiveXObject('ADODB.Connection');
        cn.Open('Provider=Microsoft.Jet.OLEDB.4.0;Data Source=' + mdb + ';Jet OLEDB:Database Password=' + a(3) + ';Mode=Read;');
        function v(x) { if (x === null || x === undefined) return ''; if (typeof x === 'date') { var d = new Date(x); return d.getFullYear() + '-' + ('0' + (d.getMonth() + 1)).slice(-2) + '-' + ('0' + d.getDate()).slice(-2); } return String(x).replace(/[\t\r\n]/g, ' '); }
        function q(tag, sql) { var rs = cn.Execute(sql); while (!rs.EOF) { var r = [tag]; for (var i = 0; i < rs.Fields.Count; i++) r.push(v(rs.Fields(i).Value)); f.WriteLine(r.join('\t')); rs.MoveNext(); } rs.Close(); }
        var p = rp.replace(/'/g, '');
        q('PAT', "SELECT REG_PAT, NOM_PAT FROM Patron WHERE REG_PAT='" + p + "'");
        q('ASE', "SELECT A.NUM_AFIL, A.NOM_ASEG, A.CURP, A.SAL_IMSS, A.FEC_ALT, A.FEC_BAJ, A.TIP_TRA, A.SEM_JORD, A.CVE_UBC, F.UMF_TRAB, F.TIP_SAL, F.CVE_MUN, A.PAG_INFO, A.TIP_DSC, A.VAL_DSC, A.FEC_DSC, A.TRA_PENIV FROM Asegura A LEFT JOIN Afiliacion F ON F.REG_PATR = A.REG_PATR AND F.NUM_AFIL = A.NUM_AFIL WHERE A.REG_PATR='" + p + "'");
        q('MOV', "SELECT NUM_AFIL, TIP_MOVS, FEC_INIC, SAL_MOVT, NUM_DIAS FROM Movtos WHERE REG_PATR='" + p + "'");
        q('UMA', 'SELECT TOP 1 Valor, Fec_Ini FROM UMA ORDER BY Fec_Ini DESC');
        q('PRT', "SELECT TOP 1 Prima_Rt, Ano, Mes FROM Prima_RT WHERE Reg_Pat='" + p + "' ORDER BY Ano DESC, ValMes DESC");
        q('INP', 'SELECT TOP 1 MES_ANO FROM INPC ORDER BY MES_ANO DESC');
        cn.Close(); f.Close();

        """;
    #endregion

    /// <summary>Valida la carpeta del SUA: ruta sin "..", que no sea una unidad mapeada
    /// y que contenga la base del SUA.</summary>
    public static String? ValidarCarpeta(String? carpeta) {
        // Returns null when the folder passes and a user-facing message otherwise. The path is
        // normalized first, so "//srv/sua/" is checked as "\\srv\sua". The normalized value stays
        // local and does not change the caller's string.
        carpeta = (carpeta ?? "").Trim().Replace('/', '\\').TrimEnd('\\');
        if (carpeta.Length == 0) return "Falta configurar la carpeta del SUA.";
        // Only paths starting with two backslashes are accepted, and any ".." rejects the path,
        // even inside a folder name.
        if (!carpeta.StartsWith(@"\\") || carpeta.Contains("..")) return "Ruta inválida: se requiere UNC absoluta (\\\\servidor\\recurso).";
        // Una unidad mapeada no es la ruta directa del equipo.
        try {
            // A path starting with two backslashes is not handed to DriveInfo; otherwise only the
            // first character is. A NoRootDirectory or Network result, or any exception from
            // DriveInfo, returns the mapped-drive message.
            System.IO.DriveType tipo = carpeta.StartsWith(@"\\") ? System.IO.DriveType.Unknown : new System.IO.DriveInfo(carpeta[..1]).DriveType;
            if (tipo == System.IO.DriveType.NoRootDirectory || tipo == System.IO.DriveType.Network)
                return "Los equipos IMSS requieren ruta invariable: captura la ruta directa del equipo en lugar de una unidad mapeada.";
        } catch {
            return "Los equipos IMSS requieren ruta invariable: captura la ruta directa del equipo en lugar de una unidad mapeada.";
        }
        // Checked last, so a missing SUA.MDB is reported only after the path shape has passed.
        if (!System.IO.File.Exists(System.IO.Path.Combine(carpeta, _ARCHIVO_MDB))) return "No se encontró la base del SUA en la carpeta indicada.";
        return null;
    }

    /// <summary>Semáforo a nivel de proceso: Jet OLEDB 4.0 es de 32 bits; con bases grandes
    /// varias lecturas simultáneas competían por memoria y disco.</summary>
    private static readonly SemaphoreSlim _gate = new(initialCount: 2, maxCount: 2);

    /// <summary>Copia la base a una carpeta temporal para que la lectura OLEDB Jet 4.0 no tome locks
    /// sobre el archivo original del equipo IMSS, y la lee con cscript.</summary>
    public static async Task<(Boolean Ok, String Error, SuaDatos? Datos)> LeerAsync(
            String carpeta, String registroPatronal, ILogger log, CancellationToken ct = default) {
        String? err = ValidarCarpeta(carpeta);
        if (err is not null) return (false, err, null);
        if (String.IsNullOrWhiteSpace(registroPatronal)) return (false, "El registro patronal es inválido.", null);
        // cscript de 32 bits: Jet 4.0 no existe en 64 bits.
        String rutaCscript = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows),
            "SysWOW64", "cscript.exe");
        if (!System.IO.File.Exists(rutaCscript)) return (false, "Windows no dispone del motor requerido para leer el SUA (cscript.exe).", null);
        // The wait sits outside the try, so a wait cancelled through ct throws to the caller
        // without reaching the finally. That finally would otherwise release a slot that was never
        // taken.
        await _gate.WaitAsync(ct);
        // A new GUID folder per call keeps the two concurrent reads from overwriting each other's
        // copy, script or output.
        String tmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(), $"daltelix_sua_{Guid.NewGuid():N}");
        try {
            System.IO.Directory.CreateDirectory(tmp);
            // Rebuilt from the caller's carpeta, since ValidarCarpeta normalized only its own
            // copy. Trailing separators are trimmed before SUA.MDB is appended.
            String mdb = System.IO.Path.Combine(carpeta.Trim().TrimEnd('\\', '/'), _ARCHIVO_MDB);
            (String Mdb, String Vbs, String Out) = (RutaMdb: System.IO.Path.Combine(tmp, _ARCHIVO_MDB), RutaVbs: System.IO.Path.Combine(tmp, "suadump.js"), RutaOut: System.IO.Path.Combine(tmp, "suadump.txt"));

            // The timestamp is taken from the original file before copying and is reported as
            // ArchivoModificado.
            DateTime modificado = System.IO.File.GetLastWriteTime(mdb);
            // Sharing ReadWrite and Delete lets the copy proceed while another program holds the
            // file open. CreateNew on the destination fails if the file already exists, which the
            // unique folder prevents.
            using (var origen = new System.IO.FileStream(mdb, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite | System.IO.FileShare.Delete))
            using (var copia  = new System.IO.FileStream(Mdb, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write))
                await origen.CopyToAsync(copia, ct);
            // Written as UTF-16 (Encoding.Unicode), the same encoding used later to read the
            // output file.
            await System.IO.File.WriteAllTextAsync(Vbs, _VBS, System.Text.Encoding.Unicode, ct);

            // ArgumentList: cada argumento se pasa por separado, sin unirlo en un string manual ni pasar por otro shell.
            var psi = new ProcessStartInfo(rutaCscript) { UseShellExecute=false, CreateNoWindow=true, RedirectStandardError=true, RedirectStandardOutput=true };
            // Everything after the script path reaches the script in order as a(0) to a(3):
            // database copy, output file, employer registration and password. The //B switch runs
            // cscript in batch mode.
            String[] argsCscript = { "//Nologo", "//B", Vbs, Mdb, Out, registroPatronal, _PASSWORD_JET };
            foreach (String arg in argsCscript) psi.ArgumentList.Add(arg);
            using Process proc = Process.Start(psi)!;
            // Both pipes are drained from the start, so the child process cannot block on a full
            // output buffer while WaitForExitAsync is waiting.
            Task<String> tErr = proc.StandardError.ReadToEndAsync(ct);
            Task<String> tOut = proc.StandardOutput.ReadToEndAsync(ct);
            TimeSpan timeout = TimeSpan.FromSeconds(45);
            using (var cts = CancellationTokenSource.CreateLinkedTokenSource(ct)) {
                // The linked token fires either on caller cancellation or after 45 seconds. Both
                // cases land in the same catch and return the timeout message.
                cts.CancelAfter(timeout);
                try {
                    await proc.WaitForExitAsync(cts.Token);
                } catch (OperationCanceledException) {
                    try {
                        // Passing true kills the whole process tree. The return that follows still
                        // runs the finally, which releases the slot and deletes the temp folder.
                        proc.Kill(true);
                    } catch {
                        // Ignoramos error si no pudiéramos matar el proceso.
                    }
                    return (false, "La consulta tardó demasiado y se canceló por seguridad.", null);
                }
            }
            // A nonzero exit code or a missing output file counts as a failed read. Only in this
            // case are stderr and stdout awaited and logged together.
            if (proc.ExitCode != 0 || !System.IO.File.Exists(Out)) {
                log.LogWarning("cscript código {C}: {E}", proc.ExitCode, (await tErr + await tOut).Trim());
                return (false, "No pudo entrarse a la base del SUA. Si otra aplicación del IMSS está bloqueándola o una corrección manual invalidó la conexión, cierre cualquier instancia de Aplicaciones IMSS y reintente.", null);
            }

            var datos = new SuaDatos { RegistroPatronal = registroPatronal, ArchivoModificado = modificado };
            // Each line holds the tag in column 0 and then the query's columns in SELECT order.
            // Lines with unknown tags are ignored.
            String[] filas = await System.IO.File.ReadAllLinesAsync(Out, Encoding.Unicode, ct);
            foreach (String fila in filas) {
                String[] c = fila.Split('\t');
                String tag = c[0];
                if (tag == "PAT") { datos.NombrePatron = c.ElementAtOrDefault(2)?.Trim() ?? ""; continue; }
                if (tag == "ASE") {
                    // NOM_ASEG is split on '$' after slashes become spaces, so "A$B/C$D" gives
                    // paternal surname "A", maternal surname "B C" and given name "D". Missing
                    // parts become empty strings.
                    String[] nom = (c[2] ?? "").Replace('/', ' ').Split('$');
                    String claveTrab = (c.ElementAtOrDefault(9) ?? "").Trim();
                    // When column 9 (CVE_UBC) is non-empty, ClaveTrabajador joins column 12 in
                    // front of it, so "07" and "123" give "07123". When column 9 is empty, the key
                    // is empty.
                    String claveAf = (c.ElementAtOrDefault(12) ?? "").Trim();
                    datos.Asegurados.Add(new SuaAsegurado {
                        Nss = c[1].Trim(),
                        ApellidoPaterno = nom.ElementAtOrDefault(0)?.Trim() ?? "",
                        ApellidoMaterno = nom.ElementAtOrDefault(1)?.Trim() ?? "",
                        Nombre = nom.ElementAtOrDefault(2)?.Trim() ?? "",
                        Curp = c[3].Trim().ToUpperInvariant(),
                        Sbc = _dec(c[4]),
                        FechaAlta = _fecha(c[5]),
                        FechaBaja = _fecha(c[6]),
                        TipoTrabajador = _int(c[7], 1),
                        Jornada = _int(c[8], 0),
                        Umf = (c.ElementAtOrDefault(10) ?? "").Trim(),
                        TipoSalario = _int(c.ElementAtOrDefault(11), 0),
                        ClaveTrabajador = claveTrab.Length > 0 ? $"{claveAf}{claveTrab}" : "",
                        CreditoInfonavit = (c.ElementAtOrDefault(13) ?? "").Trim(),
                        TipoDescuento = (c.ElementAtOrDefault(14) ?? "").Trim(),
                        ValorDescuento = _dec(c.ElementAtOrDefault(15)),
                        FechaDescuento = _fecha(c.ElementAtOrDefault(16)),
                        Pension = (c.ElementAtOrDefault(17) ?? "").Trim(),
                    });
                    continue;
                }
                if (tag == "MOV") {
                    // A movement whose date is not in yyyy-MM-dd form is dropped entirely rather
                    // than stored with a default date.
                    DateTime? fecha = _fecha(c[3]);
                    if (fecha is null) continue;
                    datos.Movimientos.Add(new SuaMovimiento {
                        Nss = c[1].Trim(),
                        TipoSua = c[2].Trim().PadLeft(2, ' '),
                        Fecha = fecha.Value,
                        Salario = _dec(c[4]),
                        Dias = _int(c.ElementAtOrDefault(5), 0),
                    });
                    continue;
                }
                // Only the latest UMA row is queried. An unparseable value becomes 0 and an
                // unparseable date becomes null.
                if (tag == "UMA") { datos.Uma = _dec(c[1]); datos.UmaDesde = _fecha(c[2]); continue; }
                // The rate is formatted with up to five decimals and no trailing zeros, followed
                // by the year and month columns in parentheses. For example, "0.543550" gives
                // "0.54355 (" + year + "-" + month + ")".
                if (tag == "PRT") { datos.PrimaRt = $"{_dec(c[1]).ToString("0.#####", System.Globalization.CultureInfo.InvariantCulture)} ({c[2]}-{c[3]})"; continue; }
                if (tag == "INP") { datos.InpcUltimo = c[1].Trim(); continue; }
            }

            // An empty name means no PAT row came back, so the registration was not found in the
            // database. This is reported as an error even if other rows were parsed.
            if (datos.NombrePatron.Length == 0)
                return (false, $"El registro patronal {registroPatronal} no aparece en la base local. Revise que indique sucursal correcta y entidad federativa.", null);
            return (true, null, datos);
        } catch (Exception ex) {
            log.LogError(ex, "Excepción fiscalizando SUA (ruta UNC); registrando la excepción.");
            return (false, "Excepción operativa al procesar el SUA", null);
        } finally {
            // Runs on every exit path after the wait succeeded, including the timeout and
            // exception returns, so each call frees exactly one slot.
            _gate.Release();
            try {
                System.IO.Directory.Delete(tmp, true);
            } catch {
                // Si no se puede borrar, la carpeta temporal queda en %TEMP%.
            }
        }
    }

    // CultureInfo invariable + plano

    private static Decimal _dec(String? s) => Decimal.TryParse((s ?? "").Trim(), System.Globalization.NumberStyles.Float,
            System.Globalization.CultureInfo.InvariantCulture, out Decimal d) ? d : 0;
    /// <summary>
    /// Parsing uses the current culture with default integer style. Null, blank or non-numeric
    /// input returns def, such as 1 for TipoTrabajador.
    /// </summary>
    private static Int32 _int(String? s, Int32 def) => Int32.TryParse((s ?? "").Trim(), out Int32 n) ? n : def;
    /// <summary>
    /// Accepts only the exact yyyy-MM-dd shape the script emits for dates. Anything else, including
    /// null or empty input, yields null.
    /// </summary>
    private static DateTime? _fecha(String? s) => DateTime.TryParseExact((s ?? "").Trim(), "yyyy-MM-dd",
            System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime f) ? f : null;

}
