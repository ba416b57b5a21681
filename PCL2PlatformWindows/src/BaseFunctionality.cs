/*
 * Provides the Windows desktop versions of the platform services: screen bounds from WPF system
 * parameters, files under the roaming application-data folder, autostart through the per-user Run
 * registry key, mail drafting, and signed downloads. GetVerifiedFile downloads a file and its
 * signature and checks them against a bundled certificate. It returns an empty array on a mismatch
 * or on any error. WriteFile and ExecuteFile store and start a file, and report failure as false
 * rather than throwing. The only shared instance state is the DownloadProgressChanged event, which
 * GetVerifiedFile raises while it downloads.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Threading.Tasks;
using System.Windows;
using BondTech.HotKeyManagement.WPF._4;
using Microsoft.Office.Interop.Outlook;
using Microsoft.Win32;
using SelleVex;

namespace PCL2PlatformWindows
{
    public class BaseFunctionality : IBaseFunctionality
    {
        /// <summary>
        /// Raised from the WebClient progress callbacks in GetVerifiedFile with only the percentage
        /// forwarded; the sender passed on is the WebClient, not this object.
        /// </summary>
        public event EventHandler<SelleVex.DownloadProgressChangedEventArgs>? DownloadProgressChanged;
        public string PlatformString => "Windows Desktop";

        public string ApplicationName => AppDomain.CurrentDomain.FriendlyName;

        public string UserSpecificAppDir
        {
            // Recomputed on each read, and the folder is created here so callers can write into
            // the returned path at once; the trailing backslash lets a file name be appended
            // directly.
            get
            {
                var appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                    @"SELDELIA\");

                if (!Directory.Exists(appData)) Directory.CreateDirectory(appData);

                return appData;
            }
        }

        public static string InstallerLogPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SELDELIA", "LIVE.STAND", "temp");

        public static readonly string SystemInformationPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SELDELIA", "LIVE.STAND", "System information");

        /// <summary>
        /// WorkArea excludes the taskbar and docked bars, so this is the usable bottom edge of the
        /// primary screen, not its physical edge.
        /// </summary>
        public double PrimaryScreenBottom
        {
            get { return SystemParameters.WorkArea.Bottom; }
        }

        public double PrimaryScreenRight
        {
            get { return SystemParameters.WorkArea.Right; }
        }

        public double VirtualScreenLeft
        {
            get { return SystemParameters.VirtualScreenLeft; }
        }

        /// <summary>
        /// Derived as origin plus size; for example, with left at -1920 and width 3840 the right
        /// edge is 1920.
        /// </summary>
        public double VirtualScreenRight
        {
            get { return VirtualScreenLeft + SystemParameters.VirtualScreenWidth; }
        }

        public double VirtualScreenTop
        {
            get { return SystemParameters.VirtualScreenTop; }
        }

        public double VirtualScreenBottom
        {
            get { return VirtualScreenTop + SystemParameters.VirtualScreenHeight; }
        }

        public string GetHotKeyText(int modifier, int key)
        {
            // The ints are cast straight to the WPF ModifierKeys and Keys enums, so callers must
            // pass those enums' numeric values.
            return HotKeyShared.CombineShortcut((System.Windows.Input.ModifierKeys) modifier, (Keys) key);
        }

        public void WriteSystemInformation(string text, string systemInformationFileName)
        {
            // Does nothing if the folder exists; the StreamWriter below overwrites any existing
            // file, and WriteLine adds a trailing newline.
            Directory.CreateDirectory(SystemInformationPath);
            using (var writer = new StreamWriter(Path.Combine(SystemInformationPath, systemInformationFileName)))
            {
                writer.WriteLine(text);
            }
        }

        public string ReadSystemInformation(string systemInformationFileName)
        {
            // A missing file yields an empty string, so callers cannot tell a missing file from an
            // empty one.
            if (new FileInfo(Path.Combine(SystemInformationPath, systemInformationFileName)).Exists)
            {
                using (var reader = new StreamReader(Path.Combine(SystemInformationPath, systemInformationFileName)))
                {
                    return reader.ReadToEnd();
                }
            }

            return "";
        }

        public bool GetAutoStartEnabled()
        {
            using (var key = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Run"))
            {
                // Only the presence of the Run entry counts; its command is not compared.
                if (key?.GetValue("LIVE.STAND-Autostart") != null) return true;
            }
            
            return false;
        }

        public void SetAutoStartEnabled(bool value)
        {
            // The preference DWORD is written before the Run key is touched, so it is saved even
            // when the Run key cannot be opened.
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\SELDELIA\LIVE.STAND\"))
            {
                key?.SetValue("AutoStartEnabled", value, RegistryValueKind.DWord);
                using var runKey = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Run", true);
                if (value)
                {
                    // If the Run key is missing, enabling stops here after saving the preference.
                    if (runKey == null) return;
                    // Quoting the path keeps spaces in the install directory intact; /autostart is
                    // passed as an argument to the started program.
                    runKey.SetValue("LIVE.STAND-Autostart", $@"""{AppDomain.CurrentDomain.BaseDirectory}{AppDomain.CurrentDomain.FriendlyName}"" /autostart");
                }
                else if (runKey?.GetValue("LIVE.STAND-Autostart") != null)
                {
                    runKey.DeleteValue("LIVE.STAND-Autostart");
                }
            }
        }

        public void SendMail(string recipient, string subject, string body, string attachment)
        {
            // The default mail client name is read first, with the mailto association's ProgId as
            // the fallback lookup; a value containing "Outlook" picks the Outlook path, anything
            // else goes through Mapi.
            var mail = Registry.GetValue(@"HKEY_CURRENT_USER\SOFTWARE\Clients\Mail", "", "none") ??
                       Registry.GetValue(
                           @"HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\Shell\Associations\UrlAssociations\mailto\UserChoice",
                           "ProgId", "none");
            var outlookIsMailClient = false;
            if (mail != null) outlookIsMailClient = mail.ToString().Contains("Outlook");
            if (outlookIsMailClient)
            {
                Microsoft.Office.Interop.Outlook.Application? outlookApp;

                // Creates the COM object for this CLSID and casts it to the Outlook Application
                // interface.
                outlookApp = (Microsoft.Office.Interop.Outlook.Application)Activator.CreateInstance(
                    Marshal.GetTypeFromCLSID(new Guid("0006F03A-0000-0000-C000-000000000046")));
                outlookApp.GetNamespace("MAPI");
                Microsoft.Office.Interop.Outlook._MailItem? newMail = (MailItem)outlookApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem);
                newMail.Subject = subject;
                newMail.Body = body;
                newMail.Recipients.Add(recipient);
                newMail.Attachments.Add(attachment);
                // Display(false) shows the draft non-modally; the message is not sent
                // automatically.
                newMail.Display(false);
            }
            else
            {
                var mapi = new Mapi();
                mapi.AddRecipientTo(recipient);
                // Recipient and attachment are added before SendMailPopup, which receives only
                // subject and body.
                mapi.AddAttachment(attachment);
                mapi.SendMailPopup(subject, body);
            }
        }

        public async Task<byte[]> GetVerifiedFile(string urlFile, string urlSignature, object obj)
        {
            // Any exception, such as a download error, a missing certificate or a key that is not
            // RSACryptoServiceProvider, is swallowed, so callers see the same empty array for
            // failure and for a bad signature.
            try
            {
                using (var client = new WebClient())
                {
                    client.DownloadProgressChanged += (sender, e) =>
                    {
                        DownloadProgressChanged?.Invoke(sender, new SelleVex.DownloadProgressChangedEventArgs(e.ProgressPercentage));
                    };
                    var fileContent = await client.DownloadDataTaskAsync(urlFile);
                    // The signature is fetched synchronously with the same client after the file
                    // completes.
                    var fileSig = client.DownloadData(urlSignature);

                    // The relative path resolves against the current working directory.
                    var omtx509Cert = new X509Certificate2(@"./Resources/seldelia.crt");
                    var rsa = (RSACryptoServiceProvider)omtx509Cert.PublicKey.Key;
                    var sha = new SHA256Managed();
                    var hashData = sha.ComputeHash(fileContent);
                    // VerifyHash checks a PKCS#1 v1.5 RSA signature over the SHA-256 of the
                    // downloaded bytes; the OID names the hash algorithm used.
                    if (rsa.VerifyHash(hashData, CryptoConfig.MapNameToOID("SHA256"), fileSig))
                        return fileContent;
                }
            }
            catch
            {
                // ignored
            }

            return new byte[0];
        }

        public bool WriteFile(string path, byte[] content)
        {
            try
            {
                path = Path.GetFullPath(path);

                var info = new FileInfo(path);
                // Creates every missing parent folder and leaves existing ones unchanged.
                if (info.Directory != null) Directory.CreateDirectory(info.Directory.FullName);

                var directoryInfo = new DirectoryInfo(info.DirectoryName ?? throw new InvalidOperationException());
                var directorySecurity = directoryInfo.GetAccessControl();
                // Grants the current user full control on the target folder, inherited by its
                // files and subfolders but, with NoPropagateInherit, only one level down.
                directorySecurity.AddAccessRule(new FileSystemAccessRule(WindowsIdentity.GetCurrent().User, FileSystemRights.FullControl,
                    InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow));
                directoryInfo.SetAccessControl(directorySecurity);

                // FileMode.Create truncates an existing file; an empty content array yields an
                // empty file.
                using (var fileStream = new FileStream(path, FileMode.Create, FileAccess.Write))
                {
                    fileStream.Write(content, 0, content.Length);
                }

                return true;
            }
            catch
            {
                // Reached also when the access rules cannot be changed, in which case any folders
                // created above remain.
                return false;
            }
        }

        public bool ExecuteFile(string path)
        {
            try
            {
                path = Path.GetFullPath(path);
                // Returns once the process is started, without waiting for it to exit.
                System.Diagnostics.Process.Start(path);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
