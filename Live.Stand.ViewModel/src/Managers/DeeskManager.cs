using System;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Deesk.Domain.Entities;
using Live.Stand.Common;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Serilog;

namespace Live.Stand.ViewModel.Managers
{
    /// <summary>
    /// The desk's state at the desk-sharing service; StateToDeeskImageConverter matches these names.
    /// offline: not signed in or the service is out of reach; online: signed in, the desk is not
    /// checked in by this user; checkedIn: this user holds the desk.
    /// </summary>
    public enum DeskStatus
    {
        offline,
        online,
        checkedIn
    }

    public enum DeeskLoginResult
    {
        LoggedIn,
        UnknownInstance,
        WrongEmailOrPassword,
        Offline
    }

    /// <summary>
    /// Client of the desk-sharing service deeSK ("Seltevan" in the texts): sign-in, check-in and
    /// check-out of the desk, memory positions and the desk status, over HTTP with JSON. The
    /// service's address is read from the environment variable LIVESTAND_DEESK_URL (for example
    /// http://127.0.0.1:47632/); every path starts with the user's instance.
    /// A non-empty JsonWebToken means signed in; SettingsViewModel follows it.
    /// </summary>
    public class DeeskManager : InpcBaseClass
    {
        public const string ServerUrlVariableName = "LIVESTAND_DEESK_URL";

        private readonly ILogger logger;
        private readonly string serverUrl;
        private DeskStatus deskStatus = DeskStatus.offline;
        private string email;
        private string instance;
        private string jsonWebToken = string.Empty;

        public DeeskManager(ILogger logger = null)
        {
            this.logger = logger;
            serverUrl = Environment.GetEnvironmentVariable(ServerUrlVariableName);
        }

        #region Public Properties

        public string JsonWebToken
        {
            get => jsonWebToken;
            set
            {
                // Clearing the token signs out, so the desk shows offline.
                if (ChangeProperty(ref jsonWebToken, value ?? string.Empty) && jsonWebToken.Length == 0)
                    DeskStatus = DeskStatus.offline;
            }
        }

        /// <summary>
        /// Raised as "DeskStatus"; set by Login, CheckInToDesk, CheckOutFromDesk and UpdateDeskStatus.
        /// </summary>
        public DeskStatus DeskStatus
        {
            get => deskStatus;
            private set => ChangeProperty(ref deskStatus, value);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Signs in at the instance; on success the token is set and the desk status is online.
        /// </summary>
        public async Task<DeeskLoginResult> Login(string instance, string email, string password)
        {
            try
            {
                this.instance = instance;
                var answer = await Send("POST", "login", new JObject { ["email"] = email, ["password"] = password }, false);
                this.email = email;
                JsonWebToken = (string) answer["token"];
                DeskStatus = DeskStatus.online;
                return DeeskLoginResult.LoggedIn;
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Warning(exception, $"deeSK login of {email} at {instance} failed");
                switch ((exception as WebException)?.Response is HttpWebResponse response ? response.StatusCode : 0)
                {
                    case HttpStatusCode.NotFound:
                        return DeeskLoginResult.UnknownInstance;
                    case HttpStatusCode.Unauthorized:
                        return DeeskLoginResult.WrongEmailOrPassword;
                    default:
                        return DeeskLoginResult.Offline;
                }
            }
        }

        /// <summary>
        /// Checks the desk in for the signed-in user; false when not signed in or the desk is held
        /// by someone else.
        /// </summary>
        public async Task<bool> CheckInToDesk(string serialNumber)
        {
            if (string.IsNullOrEmpty(JsonWebToken) || string.IsNullOrEmpty(serialNumber))
                return false;

            try
            {
                await Send("POST", $"desks/{Uri.EscapeDataString(serialNumber)}/checkin", new JObject());
                DeskStatus = DeskStatus.checkedIn;
                return true;
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Warning(exception, $"deeSK check-in of desk {serialNumber} failed");
                return false;
            }
        }

        /// <summary>
        /// Checks the desk out for the user with this email. Does nothing when not signed in;
        /// failures are logged only, so closing the app goes on.
        /// </summary>
        public async Task CheckOutFromDesk(string serialNumber, string email)
        {
            if (string.IsNullOrEmpty(JsonWebToken) || string.IsNullOrEmpty(serialNumber))
                return;

            try
            {
                await Send("POST", $"desks/{Uri.EscapeDataString(serialNumber)}/checkout", new JObject { ["email"] = email });
                DeskStatus = DeskStatus.online;
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Warning(exception, $"deeSK check-out of desk {serialNumber} failed");
            }
        }

        /// <summary>
        /// Sends one of the user's memory positions (index 1 sit, 2 stand); a refusal shows the
        /// matching message.
        /// </summary>
        public async Task SetMemoryPosition(MemoryPosition memoryPosition)
        {
            try
            {
                await Send("PUT", "memorypositions", JObject.FromObject(memoryPosition));
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Warning(exception, $"deeSK memory position {memoryPosition.Index} not saved");
                WindowManager.Instance.ShowMessageBox(memoryPosition.Index == 1
                    ? Resources.Resources.StringCouldNotSaveSitPositionToSeltevan
                    : Resources.Resources.StringCouldNotSaveStandPositionToSeltevan);
            }
        }

        /// <summary>
        /// Asks the service who holds the desk and sets DeskStatus.
        /// </summary>
        public async Task UpdateDeskStatus(string serialNumber)
        {
            if (string.IsNullOrEmpty(JsonWebToken) || string.IsNullOrEmpty(serialNumber))
            {
                DeskStatus = DeskStatus.offline;
                return;
            }

            try
            {
                var answer = await Send("GET", $"desks/{Uri.EscapeDataString(serialNumber)}", null);
                DeskStatus = string.Equals((string) answer["checkedInBy"], email, StringComparison.OrdinalIgnoreCase)
                    ? DeskStatus.checkedIn
                    : DeskStatus.online;
            }
            catch (Exception exception)
            {
                logger?.ForContext(GetType()).Warning(exception, "deeSK desk status not read");
                DeskStatus = DeskStatus.offline;
            }
        }

        #endregion

        #region Private Methods

        private async Task<JObject> Send(string method, string path, JObject body, bool withToken = true)
        {
            if (string.IsNullOrEmpty(serverUrl))
                throw new InvalidOperationException($"{ServerUrlVariableName} names no deeSK server");

            using (var client = new WebClient { Encoding = Encoding.UTF8 })
            {
                var url = new Uri(new Uri(serverUrl), Uri.EscapeDataString(instance ?? string.Empty) + "/" + path);
                client.Headers[HttpRequestHeader.ContentType] = "application/json";
                if (withToken)
                    client.Headers[HttpRequestHeader.Authorization] = "Bearer " + JsonWebToken;
                var answer = method == "GET"
                    ? await client.DownloadStringTaskAsync(url)
                    : await client.UploadStringTaskAsync(url, method, body.ToString(Formatting.None));
                return string.IsNullOrEmpty(answer) ? new JObject() : JObject.Parse(answer);
            }
        }

        #endregion
    }
}
