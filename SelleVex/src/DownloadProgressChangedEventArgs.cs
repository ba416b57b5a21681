/*
 * Event data that carries one integer progress percentage, set at construction and read-only
 * afterwards.
 */
using System;

namespace SelleVex
{
    public class DownloadProgressChangedEventArgs : EventArgs
    {
        public DownloadProgressChangedEventArgs(int progressPercentage)
        {
            ProgressPercentage = progressPercentage;
        }

        public int ProgressPercentage { get; }
    }
}
