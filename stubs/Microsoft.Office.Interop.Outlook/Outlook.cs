// Stand-in for Microsoft.Office.Interop.Outlook (the interop package is not served here; Outlook
// itself is a host program): the members PCL2PlatformWindows' SendMail calls, as plain interfaces
// for the Outlook application object SendMail creates. Results SendMail discards are left out.
namespace Microsoft.Office.Interop.Outlook
{
    public enum OlItemType
    {
        olMailItem = 0
    }

    public interface Application
    {
        void GetNamespace(string Type);

        object CreateItem(OlItemType ItemType);
    }

    public interface _MailItem
    {
        string Subject { get; set; }

        string Body { get; set; }

        Recipients Recipients { get; }

        Attachments Attachments { get; }

        void Display(object Modal);
    }

    public interface MailItem : _MailItem
    {
    }

    public interface Recipients
    {
        void Add(string Name);
    }

    public interface Attachments
    {
        void Add(object Source);
    }
}
