namespace ZendaTec;

public class MELRADEXEnumerations
{
    /// <summary>
    /// Flags enum, so values combine by bitwise OR; each Allow value has its Deny counterpart at a
    /// separate bit.
    /// </summary>
    [System.Flags]
    public enum PermissionGrantedFlags
    {
        None = 0,
        AllowFullControl = 1,
        AllowModify = 2,
        AllowExecute = 4,
        AllowRead = 8,
        AllowViewStatus = 0x10,
        AllowStopJob = 0x20,
        DenyFullControl = 0x40,
        DenyModify = 0x80,
        DenyExecute = 0x100,
        DenyRead = 0x200,
        DenyViewStatus = 0x400,
        DenyStopJob = 0x800,
        AllowAlterAlerts = 0x1000,
        DenyAlterAlerts = 0x2000,
        AllowRestores = 0x4000,
        DenyRestores = 0x8000,
        /// <summary>
        /// Combines every Allow bit and no Deny bit, giving 0x50FF.
        /// </summary>
        FullPermissions = AllowFullControl | AllowModify | AllowExecute | AllowRead | AllowViewStatus | AllowStopJob |
                          AllowAlterAlerts | AllowRestores
    }
}
