/*
 * Declares the platform-dependent services the application relies on: identity and directory
 * strings, screen bounds, system-information files, hotkey text, autostart, mail, and a download,
 * write and execute chain whose download progress is reported through an event.
 */
using System;
using System.Threading.Tasks;

namespace SelleVex
{
    public interface IBaseFunctionality
    {
        string PlatformString { get; }

        string ApplicationName { get; }

        string UserSpecificAppDir { get; }

        double PrimaryScreenBottom { get; }

        double PrimaryScreenRight { get; }

        double VirtualScreenLeft { get; }

        double VirtualScreenRight { get; }

        double VirtualScreenTop { get; }

        double VirtualScreenBottom { get; }

        void WriteSystemInformation(string text, string systemInformationFileName);

        string ReadSystemInformation(string systemInformationFileName);

        string GetHotKeyText(int modifier, int key);

        bool GetAutoStartEnabled();

        void SetAutoStartEnabled(bool value);

        void SendMail(string recipient, string subject, string body, string attachment);

        /// <summary>
        /// Takes two URLs, one for the file and one for its signature, and asynchronously yields
        /// the file as a byte array.
        /// </summary>
        Task<byte[]> GetVerifiedFile(string urlFile, string urlSignature, object bvm);

        event EventHandler<DownloadProgressChangedEventArgs> DownloadProgressChanged;

        bool WriteFile(string path, byte[] content);

        bool ExecuteFile(string path);
    }
}
