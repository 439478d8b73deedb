using System.Runtime.Serialization;

namespace ZendaTec
{
    /// <summary>
    /// Volume information carried by a FileTaskRequest (ActionRequests.VolumeInfo).
    /// </summary>
    [DataContract]
    public class MELRADEXVolumeInfoData
    {
        public MELRADEXVolumeInfoData Clone()
        {
            return (MELRADEXVolumeInfoData)MemberwiseClone();
        }
    }
}
