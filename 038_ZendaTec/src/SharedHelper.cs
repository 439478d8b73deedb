/*
 * Measures a message's protobuf-net serialized size in bytes by writing it to a memory stream; a
 * static switch controls whether ToString calls it.
 */
namespace ZendaTec
{
	using System.IO;
	using LandaRia;
	using ProtoBuf;

	public class SharedHelper
	{
		public static bool TraceSerializedSizes = false;

        public static long SerializedSize<T>(T MsgItem)
        {
            long lngSize = 0;

            lngSize = 0;

			using (MemoryStream oMS = new())
			{
				Serializer.Serialize<T>(oMS, MsgItem);
				lngSize = oMS.Length;
			}
			return lngSize;
        }
    }
}
