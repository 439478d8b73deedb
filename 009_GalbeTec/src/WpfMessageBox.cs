namespace GalbeTec.WpfMessageBox
{
    // 017's BalloonTip imports the namespace GalbeTec.WpfMessageBox; no caller uses a member of it, so
    // this class, which gives the namespace its place, holds none.
    public static class WpfMessageBox
    {
    }
}
