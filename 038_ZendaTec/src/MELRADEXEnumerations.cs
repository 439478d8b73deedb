/*
 * Groups three enums: permission bits in matching allow and deny pairs, server folder system bits,
 * and status-detail bits whose numbers are taken from SubscribeRequest.StatusDetailFlags so both
 * carry the same bits.
 */
namespace ZendaTec;

public class MELRADEXEnumerations
{
    [System.Flags]
    public enum PermissionGrantedFlags
    {
        /// <summary>
        /// For the first six pairs, each Deny bit sits six places above its Allow partner, e.g.
        /// AllowRead 0x8 and DenyRead 0x200.
        /// </summary>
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
        /// FullPermissions sets every Allow bit and no Deny bit:
        /// 0x1|0x2|0x4|0x8|0x10|0x20|0x1000|0x4000 = 0x503F.
        /// </summary>
        FullPermissions = AllowFullControl | AllowModify | AllowExecute | AllowRead | AllowViewStatus | AllowStopJob |
                          AllowAlterAlerts | AllowRestores
    }

    /// <summary>
    /// System flags of a server folder row.
    /// </summary>
    [System.Flags]
    public enum ServerFolderSystemFlags
    {
        None = 0,
        SystemFolder_Recycle = 0x1
    }

    /// <summary>
    /// The SubscribeRequest.DetailsNeeded bits under the names the status service tests.
    /// </summary>
    [System.Flags]
    public enum DetailedStatusFlags
    {
        None = 0,
        ObjectChanges = SubscribeRequest.StatusDetailFlags.ObjChanges,
        SummaryInfo = SubscribeRequest.StatusDetailFlags.Summary,
        PublisherDbInfo = SubscribeRequest.StatusDetailFlags.DBConnectInfo,
        FileActionStatus = SubscribeRequest.StatusDetailFlags.FileActions
    }
}
