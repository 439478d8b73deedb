/*
 * Tells protobuf-net to serialize the members named DomainName, ComputerName and
 * IncludeDomainInDisplayName as fields 1, 2 and 3.
 */
using ZendaTec.MELRADEXCommonLib4;
using LandaRia;

namespace ZendaTec.MELRADEXCommonLib4
{
    [ProtoBuf.ProtoContract]
    [ProtoBuf.ProtoPartialMember(1, "DomainName")]
    [ProtoBuf.ProtoPartialMember(2, "ComputerName")]
    [ProtoBuf.ProtoPartialMember(3, "IncludeDomainInDisplayName")]
    public class MachineName
    {
    }
}
