/*
 * Immutable holder for a hotkey: key id, modifier id and display text are set once by the
 * constructor and exposed read-only.
 */
namespace Live.Stand.Common
{
    public class HotKey
    {
        public HotKey(int keyId, int modifiersId, string text)
        {
            KeyId = keyId;
            ModifiersId = modifiersId;
            Text = text;
        }
        public int KeyId
        {
            get;
        }

        public int ModifiersId
        {
            get;
        }

        public string Text
        {
            get;
        }
    }
}
