/*
 * Serializable data holder for one balloon notification: its kind, affected file, text, title,
 * icon, display duration and expiry time.
 */
using GalbeTec.WpfMessageBox;
using System;
using System.Windows;
using System.Windows.Forms;

namespace SelriTo
{
    [Serializable]
    public class BalloonTip
    {
        /// <summary>
        /// Values are fixed explicitly, so stored numbers keep mapping to the same members.
        /// </summary>
        public enum TipTypes
        {
            Info = 0,
            Blocking = 1,
            Unblocking = 2
        }

        public TipTypes TipType { get; set; }

        public string AffectedFile { get; set; }

        public string TipText { get; set; }

        public int DisplayDuration { get; set; }

        public DateTime TipExpires { get; set; }

        public string TipTitle { get; set; }

        public ToolTipIcon TipIcon { get; set; }
    }
}
