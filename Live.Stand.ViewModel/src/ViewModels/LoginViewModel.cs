/*
 * Login checks the email, password and instance in turn, then asks DeeskManager, and turns any
 * failure into a message box. Only when every step succeeds does it check the desk in, save the
 * entries and hide the panel. The constructor registers this instance on MainWindowViewModel and
 * preloads the email and instance from the database. DatabaseModel and DeeskManager are read
 * through MainWindowViewModel on each use, so an instance swapped in there is picked up.
 */
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Live.Stand.Common;
using Live.Stand.Core;
using Live.Stand.ViewModel.Managers;
using Serilog;

namespace Live.Stand.ViewModel.ViewModels
{
    /// <summary>
    /// The login panel for the desk-sharing service: the instance and email come from the DEESK_*
    /// settings, and a successful login checks the desk in, saves them with the password and turns
    /// the automatic login at start on.
    /// </summary>
    public class LoginViewModel : InpcBaseClass
    {
        private static readonly Regex EmailPattern = new Regex(@"^[^@\s]+@[^@\s]+\.[^@\s]+$");

        private readonly ILogger logger;
        private readonly MainWindowViewModel mainWindowViewModel;
        private string email;
        private string instance;

        #region Constructors

        /// <summary>
        /// With a null logger, the ?. calls skip debug and error logging.
        /// </summary>
        public LoginViewModel(MainWindowViewModel mainWindowViewModel, ILogger logger = null)
        {
            this.logger = logger;
            mainWindowViewModel.LoginViewModel = this;
            // This must be set before the two reads below, because the DatabaseModel property
            // resolves through this field.
            this.mainWindowViewModel = mainWindowViewModel;
            // The fields are set directly, so no change notification is raised during
            // construction.
            email = DatabaseModel.ReadSetting(DatabaseModel.DeeskUserEmailSettingName);
            instance = DatabaseModel.ReadSetting(DatabaseModel.DeeskUserInstanceSettingName);
        }

        #endregion

        #region Public Properties

        public string Email
        {
            get => email;
            set => ChangeProperty(ref email, value);
        }

        public string Instance
        {
            get => instance;
            set => ChangeProperty(ref instance, value);
        }

        #endregion

        private DatabaseModel DatabaseModel => mainWindowViewModel.DatabaseModel;

        private DeeskManager DeeskManager => mainWindowViewModel.DeeskManager;

        #region Public Methods

        /// <summary>
        /// Checks the entries, signs in and checks the desk in; an error is shown and leaves the
        /// panel open.
        /// </summary>
        public async Task Login(string password)
        {
            logger?.ForContext(GetType()).Debug($"Login of {Email} at {Instance}");
            // The checks run in order and the first failure sets the message. An email of "x" with
            // an empty password reports only the invalid email.
            string error = null;
            if (string.IsNullOrWhiteSpace(Email))
                error = Resources.Resources.StringEnterAnEmail;
            else if (!EmailPattern.IsMatch(Email.Trim()))
                error = Resources.Resources.StringEnterAValidEmail;
            else if (string.IsNullOrEmpty(password))
                error = Resources.Resources.StringEnterAPassword;
            else if (string.IsNullOrWhiteSpace(Instance))
                error = Resources.Resources.StringEnterAValidSeltevanInstance;
            else
            {
                // Email and instance are trimmed, but the password is sent as typed. Results not
                // listed below leave error null and count as success.
                switch (await DeeskManager.Login(Instance.Trim(), Email.Trim(), password))
                {
                    case DeeskLoginResult.UnknownInstance:
                        error = Resources.Resources.StringEnterAValidSeltevanInstance;
                        break;
                    case DeeskLoginResult.WrongEmailOrPassword:
                        error = Resources.Resources.StringPleaseCheckInstanceNameEmailAndPassword;
                        break;
                    case DeeskLoginResult.Offline:
                        error = Resources.Resources.ErrorAnErrorOccured;
                        break;
                }
            }

            if (error != null)
            {
                // Returning here writes nothing, so the stored entries from an earlier login stay
                // and the panel stays visible.
                WindowManager.Instance.ShowMessageBox(error);
                return;
            }

            // If this check-in throws, the settings below are not written.
            await DeeskManager.CheckInToDesk(mainWindowViewModel.DeeskDeskSerialNumber);

            DatabaseModel.WriteSetting(DatabaseModel.DeeskUserEmailSettingName, Email.Trim());
            DatabaseModel.WriteSetting(DatabaseModel.DeeskUserPasswordSettingName, password);
            DatabaseModel.WriteSetting(DatabaseModel.DeeskUserInstanceSettingName, Instance.Trim());
            // Stored as "True" in the database, so the sign-in is repeated at the next start.
            mainWindowViewModel.DeeskAutomaticLogin = true;
            mainWindowViewModel.DeeskLoginControlIsVisible = false;
        }

        #endregion
    }
}
