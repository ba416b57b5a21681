using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace PCL2PlatformWindows
{
    /// <summary>
    /// Hands a mail to the system's mail client through Simple MAPI (MAPISendMail in MAPI32.DLL);
    /// SendMail falls back on it when Outlook is not the mail client. MAPI32.DLL exists only on
    /// Windows, elsewhere sending throws DllNotFoundException.
    /// </summary>
    public class Mapi
    {
        private const int MapiLogonUi = 0x00000001;
        private const int MapiDialog = 0x00000008;
        private const int MapiTo = 1;

        private readonly List<string> recipientsTo = new List<string>();
        private readonly List<string> attachments = new List<string>();

        /// <summary>
        /// Adds an address to the mail's To line; an empty address is left out.
        /// </summary>
        public void AddRecipientTo(string email)
        {
            if (!string.IsNullOrEmpty(email)) recipientsTo.Add(email);
        }

        /// <summary>
        /// Attaches the file at the path under its own file name; an empty path is left out.
        /// </summary>
        public void AddAttachment(string path)
        {
            if (!string.IsNullOrEmpty(path)) attachments.Add(path);
        }

        /// <summary>
        /// Opens the mail client's compose window with the recipients, attachments, subject and body,
        /// signing in with the client's dialog if needed. Returns MAPI's result code (0 sent or
        /// handed to the client, 1 cancelled by the user, others MAPI errors).
        /// </summary>
        public int SendMailPopup(string subject, string body)
        {
            return SendMail(subject, body, MapiLogonUi | MapiDialog);
        }

        private int SendMail(string subject, string body, int flags)
        {
            var message = new MapiMessage { Subject = subject, NoteText = body };
            var recipients = recipientsTo.ConvertAll(email => new MapiRecipDesc { RecipClass = MapiTo, Name = email, Address = "SMTP:" + email });
            var files = attachments.ConvertAll(path => new MapiFileDesc { Position = -1, Path = path, Name = Path.GetFileName(path) });
            try
            {
                message.Recips = AllocArray(recipients);
                message.RecipCount = recipients.Count;
                message.Files = AllocArray(files);
                message.FileCount = files.Count;
                return MAPISendMail(IntPtr.Zero, IntPtr.Zero, message, flags, 0);
            }
            finally
            {
                FreeArray<MapiRecipDesc>(message.Recips, recipients.Count);
                FreeArray<MapiFileDesc>(message.Files, files.Count);
            }
        }

        private static IntPtr AllocArray<T>(List<T> items)
        {
            if (items.Count == 0) return IntPtr.Zero;
            var size = Marshal.SizeOf(typeof(T));
            var array = Marshal.AllocHGlobal(size * items.Count);
            for (var i = 0; i < items.Count; i++)
            {
                Marshal.StructureToPtr(items[i], IntPtr.Add(array, i * size), false);
            }

            return array;
        }

        private static void FreeArray<T>(IntPtr array, int count)
        {
            if (array == IntPtr.Zero) return;
            var size = Marshal.SizeOf(typeof(T));
            for (var i = 0; i < count; i++)
            {
                Marshal.DestroyStructure(IntPtr.Add(array, i * size), typeof(T));
            }

            Marshal.FreeHGlobal(array);
        }

        [DllImport("MAPI32.DLL", CharSet = CharSet.Ansi)]
        private static extern int MAPISendMail(IntPtr session, IntPtr uiParam, MapiMessage message, int flags, int reserved);

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        private class MapiMessage
        {
            public int Reserved;
            public string Subject;
            public string NoteText;
            public string MessageType;
            public string DateReceived;
            public string ConversationId;
            public int Flags;
            public IntPtr Originator;
            public int RecipCount;
            public IntPtr Recips;
            public int FileCount;
            public IntPtr Files;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        private class MapiRecipDesc
        {
            public int Reserved;
            public int RecipClass;
            public string Name;
            public string Address;
            public int EntryIdSize;
            public IntPtr EntryId;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        private class MapiFileDesc
        {
            public int Reserved;
            public int Flags;
            public int Position;
            public string Path;
            public string Name;
            public IntPtr FileType;
        }
    }
}
