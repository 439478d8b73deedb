/*
 * Groups several StatusPackage instances with a ComServiceId Guid into one serializable data
 * contract.
 */
using System;
using System.Runtime.Serialization;

namespace ZendaTec
{
    [DataContract]
    public class StatusPackages
    {
        [DataMember(Order = 1)]
        public StatusPackage[] Packages { get; set; }

        [DataMember(Order = 2)]
        public Guid ComServiceId { get; set; }

    };
}
