/*
 * Collects everything known about one license: validity, plan, expiry and countdown values,
 * modules, contact and distributor data, RFC settings, update flags, per-system entries and
 * overage records. Nearly every member is a field behind a plain get/set property, so nothing
 * checks or normalizes values. The logic sits in four read-only members: NecesitaRegistro and
 * BloqueaPortal combine the validity, trial and registration flags, while SistemaActivo and
 * EmpresasPermitidas read the Sistemas dictionary. SignedLicenseEnvelope pairs a license string
 * with a signature, and LicenseExcedido reports allowed versus active companies for one system.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Models
{
    public class LicenseInfo
    {
        private bool _isValid;
        private string _hwid = string.Empty;
        private string _licenseKey = string.Empty;
        /// <summary>
        /// The starting Plan and RfcMode values come from nsj.dltz calls rather than literals; they
        /// are evaluated once for each new object and are overwritten by any later assignment.
        /// </summary>
        private string _plan = nsj.dltz(7844);
        private string _clientName = string.Empty;
        private System.Nullable<System.DateTime> _expiresAt;
        private System.Nullable<System.DateTime> _refreshBy;
        /// <summary>
        /// A fresh object reports MaxUsers 1 and MaxWorkers 0 until the values are assigned.
        /// </summary>
        private int _maxUsers = 1;
        private int _maxWorkers;
        private bool _registrado;
        private bool _requiereRegistro;
        /// <summary>
        /// Lists and dictionaries start empty so a fresh object can be enumerated without null
        /// checks; each setter swaps in the caller's collection as given.
        /// </summary>
        private System.Collections.Generic.List<string> _modules = [];
        private System.Collections.Generic.Dictionary<string, string> _modulePayloads = [];
        private int _daysLeft;
        private int _hoursLeft;
        private int _minutesLeft;
        private string _macAddress = string.Empty;
        private string _ipAddress = string.Empty;
        private System.Nullable<System.DateTime> _activatedAt;
        private string _distributor = string.Empty;
        private string _distributorEmail = string.Empty;
        private string _distributorPhone = string.Empty;
        private string _email = string.Empty;
        private string _phone = string.Empty;
        private string _company = string.Empty;
        private bool _isTrial;
        private System.Collections.Generic.List<string> _trialBlocked = [];
        /// <summary>
        /// Keys compare with OrdinalIgnoreCase, so SistemaActivo("ventas") finds an entry stored as
        /// "VENTAS". That holds only for this initial dictionary: after the Sistemas setter runs,
        /// lookups use whatever comparer the assigned dictionary was built with.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, LicenseSistema> _sistemas = new(System.StringComparer.OrdinalIgnoreCase);
        private System.Collections.Generic.List<LicenseExcedido> _excedido = [];
        private string _message = string.Empty;
        private string _apiUrl = string.Empty;
        /// <summary>
        /// LastValidated is DateTime.MinValue until assigned, so it compares earlier than any
        /// actual timestamp.
        /// </summary>
        private System.DateTime _lastValidated = System.DateTime.MinValue;
        private string _rfc = string.Empty;
        private string _rfcMode = nsj.dltz(6295);
        private System.Collections.Generic.List<string> _rfcList = [];
        private string _individualRfc = string.Empty;
        private bool _forceUpdate;
        private string _minRequiredVersion = string.Empty;
        private string _globalMessage = string.Empty;

        public bool IsValid
        {
            get => _isValid;
            set => _isValid = value;
        }

        public string HWID
        {
            get => _hwid;
            set => _hwid = value;
        }

        public string LicenseKey
        {
            get => _licenseKey;
            set => _licenseKey = value;
        }

        public string Plan
        {
            get => _plan;
            set => _plan = value;
        }

        public string ClientName
        {
            get => _clientName;
            set => _clientName = value;
        }

        public System.Nullable<System.DateTime> ExpiresAt
        {
            get => _expiresAt;
            set => _expiresAt = value;
        }

        public System.Nullable<System.DateTime> RefreshBy
        {
            get => _refreshBy;
            set => _refreshBy = value;
        }

        public int MaxUsers
        {
            get => _maxUsers;
            set => _maxUsers = value;
        }

        public int MaxWorkers
        {
            get => _maxWorkers;
            set => _maxWorkers = value;
        }

        public bool Registrado
        {
            get => _registrado;
            set => _registrado = value;
        }

        public bool RequiereRegistro
        {
            get => _requiereRegistro;
            set => _requiereRegistro = value;
        }

        /// <summary>
        /// Registration is needed when RequiereRegistro demands it outright, or when a valid trial
        /// is not yet registered. Example: IsValid true, IsTrial true, Registrado false gives true;
        /// the same with IsTrial false and RequiereRegistro false gives false. An invalid trial
        /// never reaches the second branch.
        /// </summary>
        public bool NecesitaRegistro => RequiereRegistro || (IsValid && IsTrial && !Registrado);
        /// <summary>
        /// The portal is blocked for any invalid license and for any license needing registration,
        /// so a valid unregistered trial is blocked even though IsValid is true.
        /// </summary>
        public bool BloqueaPortal => !IsValid || NecesitaRegistro;

        public System.Collections.Generic.List<string> Modules
        {
            get => _modules;
            set => _modules = value;
        }

        public System.Collections.Generic.Dictionary<string, string> ModulePayloads
        {
            get => _modulePayloads;
            set => _modulePayloads = value;
        }

        /// <summary>
        /// DaysLeft, HoursLeft and MinutesLeft are stored values, not computed from ExpiresAt;
        /// nothing in this class keeps them in step with it.
        /// </summary>
        public int DaysLeft
        {
            get => _daysLeft;
            set => _daysLeft = value;
        }

        public int HoursLeft
        {
            get => _hoursLeft;
            set => _hoursLeft = value;
        }

        public int MinutesLeft
        {
            get => _minutesLeft;
            set => _minutesLeft = value;
        }

        public string MacAddress
        {
            get => _macAddress;
            set => _macAddress = value;
        }

        public string IpAddress
        {
            get => _ipAddress;
            set => _ipAddress = value;
        }

        public System.Nullable<System.DateTime> ActivatedAt
        {
            get => _activatedAt;
            set => _activatedAt = value;
        }

        public string Distributor
        {
            get => _distributor;
            set => _distributor = value;
        }

        public string DistributorEmail
        {
            get => _distributorEmail;
            set => _distributorEmail = value;
        }

        public string DistributorPhone
        {
            get => _distributorPhone;
            set => _distributorPhone = value;
        }

        public string Email
        {
            get => _email;
            set => _email = value;
        }

        public string Phone
        {
            get => _phone;
            set => _phone = value;
        }

        public string Company
        {
            get => _company;
            set => _company = value;
        }

        public bool IsTrial
        {
            get => _isTrial;
            set => _isTrial = value;
        }

        public System.Collections.Generic.List<string> TrialBlocked
        {
            get => _trialBlocked;
            set => _trialBlocked = value;
        }

        public System.Collections.Generic.Dictionary<string, LicenseSistema> Sistemas
        {
            get => _sistemas;
            set => _sistemas = value;
        }

        public System.Collections.Generic.List<LicenseExcedido> Excedido
        {
            get => _excedido;
            set => _excedido = value;
        }

        /// <summary>
        /// An empty Sistemas dictionary makes every system count as active. Otherwise the name must
        /// be present with activo true, and a missing name returns false. A null name throws from
        /// TryGetValue only when the dictionary has entries; with an empty dictionary the
        /// short-circuit returns true first.
        /// </summary>
        public bool SistemaActivo(string sistema)
        {
            return (Sistemas.Count == 0 || (Sistemas.TryGetValue(sistema, out var value) && value.activo));
        }

        /// <summary>
        /// Three outcomes: null when Sistemas is empty, 0 when the system is missing or inactive,
        /// and otherwise its empresas value, which may itself be null. Example: with only "ventas"
        /// set to activo true and empresas 3, "ventas" gives 3 and "compras" gives 0, while an
        /// empty dictionary gives null. Callers must tell null apart from 0.
        /// </summary>
        public int? EmpresasPermitidas(string sistema)
        {
            return Sistemas.Count == 0 ? null : !Sistemas.TryGetValue(sistema, out var value) ? new System.Nullable<int>(0) : !value.activo ? new System.Nullable<int>(0) : value.empresas;
        }

        public string Message
        {
            get => _message;
            set => _message = value;
        }

        public string ApiUrl
        {
            get => _apiUrl;
            set => _apiUrl = value;
        }

        public System.DateTime LastValidated
        {
            get => _lastValidated;
            set => _lastValidated = value;
        }

        public string Rfc
        {
            get => _rfc;
            set => _rfc = value;
        }

        public string RfcMode
        {
            get => _rfcMode;
            set => _rfcMode = value;
        }

        public System.Collections.Generic.List<string> RfcList
        {
            get => _rfcList;
            set => _rfcList = value;
        }

        public string IndividualRfc
        {
            get => _individualRfc;
            set => _individualRfc = value;
        }

        public bool ForceUpdate
        {
            get => _forceUpdate;
            set => _forceUpdate = value;
        }

        public string MinRequiredVersion
        {
            get => _minRequiredVersion;
            set => _minRequiredVersion = value;
        }

        public string GlobalMessage
        {
            get => _globalMessage;
            set => _globalMessage = value;
        }
    }

    /// <summary>
    /// Carries a license string and a signature string alongside valid, needsRegistration and
    /// message; this class neither parses the license nor checks the signature.
    /// </summary>
    public class SignedLicenseEnvelope
    {
        private bool _valid;
        private string _license = string.Empty;
        private string _signature = string.Empty;
        private bool _needsRegistration;
        private string _message = string.Empty;

        public bool valid
        {
            get => _valid;
            set => _valid = value;
        }

        public string license
        {
            get => _license;
            set => _license = value;
        }

        public string signature
        {
            get => _signature;
            set => _signature = value;
        }

        public string message
        {
            get => _message;
            set => _message = value;
        }

        public bool needsRegistration
        {
            get => _needsRegistration;
            set => _needsRegistration = value;
        }
    }

    public class LicenseSistema
    {
        private bool _activo;
        /// <summary>
        /// A null empresas on an active entry passes through EmpresasPermitidas unchanged, giving
        /// the same null as an empty Sistemas dictionary.
        /// </summary>
        private System.Nullable<int> _empresas;
        public bool activo
        {
            get => _activo;
            set => _activo = value;
        }

        public System.Nullable<int> empresas
        {
            get => _empresas;
            set => _empresas = value;
        }
    }

    /// <summary>
    /// permitidas uses the same nullable int type that EmpresasPermitidas returns, while activas is
    /// a plain count that defaults to 0.
    /// </summary>
    public class LicenseExcedido
    {
        private string _sistema = "";
        private System.Nullable<int> _permitidas;
        private int _activas;
        public string sistema
        {
            get => _sistema;
            set => _sistema = value;
        }

        public System.Nullable<int> permitidas
        {
            get => _permitidas;
            set => _permitidas = value;
        }

        public int activas
        {
            get => _activas;
            set => _activas = value;
        }
    }
}
