/*
 * Request bodies for reprovisioning a database login, adding or removing a company tied to a
 * database name, and registering a mailbox with its IMAP and SMTP servers.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class ReprovisionRequest
{
    public string DbName { get; set; }
    public string SqlUser { get; set; }
    public string SqlPassword { get; set; }
}

public class AddEmpresaRequest
{
    public string DbName { get; set; }
    public string EmpresaId { get; set; }
    public string DisplayName { get; set; }
    public string Rfc { get; set; }
    public string? DataSource { get; set; }
    public int? Port { get; set; }
}

public class RemoveEmpresaRequest
{
    public string DbName { get; set; }
    /// <summary>
    /// Both cleanup flags default to true, so a request that omits them asks for the state
    /// directory to be deleted and the process to be killed.
    /// </summary>
    public bool AlsoDeleteStateDir { get; set; } = true;
    public bool ForceKillProcess { get; set; } = true;
}

public class AltaBuzonRequest
{
    public string Email { get; set; } = "";
    public string Password { get; set; } = "";
    public string ImapServer { get; set; } = "";
    public string SmtpServer { get; set; } = "";
}
