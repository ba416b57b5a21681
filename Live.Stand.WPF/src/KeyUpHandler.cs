namespace Live.Stand.WPF
{
    /// <summary>
    /// GlobalKeyboardHook.KeyUp: a key was released (which key is not passed on).
    /// </summary>
    public delegate void KeyUpHandler();
}
