/*
 * Wraps one protobuf-net-serialized object in a data-contract envelope whose ordered members
 * describe the payload: type, method, flags, size and the bytes themselves.
 * SerializeObjectWithProtoBuf fills SerializedData and ClassSize from an object. Deserialize<T>
 * turns the bytes back into the T the caller names; nothing in the envelope checks that T matches
 * ObjectType or the type that was serialized. ToString summarizes the envelope without dumping the
 * payload.
 */
using ProtoBuf;
using LandaRia;
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    /// <summary>
    /// MELRADEX data serialization class. Used to serialize classes for transmission between systems.
    /// Don't change the order of enums!
    /// </summary>
    [DataContract]
    public class MELRADEXSerialized
    {
        #region Public Enumerations

        [Flags]
        public enum MELRADEXSerialized_Flags
        {
            None = 0x0000,
        }

        public enum ObjectTypes
        {
            StatusPackages = 1,
        }

        public enum Methods
        {
            CallbackStatusPackages = 1,
            /// <summary>
            /// ProtoBuf and CallbackStatusPackages share the value 1, so either name sets the same
            /// Method value.
            /// </summary>
            ProtoBuf = CallbackStatusPackages,
        }

        #endregion Public Enumerations

        #region Public Properties

        [DataMember(Order = 1)]
        public ObjectTypes ObjectType { get; set; }
        [DataMember(Order = 2)]
        public Methods Method { get; set; }
        [DataMember(Order = 3)]
        public MELRADEXSerialized_Flags Flags { get; set; }
        /// <summary>
        /// Set by SerializeObjectWithProtoBuf; deserializing the payload does not read it.
        /// </summary>
        [DataMember(Order = 4)]
        public int ClassSize { get; set; }
        [DataMember(Order = 5)]
        public byte[] SerializedData { get; set; }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// Uses ProtoBuffers to serialize an object into bytes in the SerializedData Property
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="SourceObject"></param>
        public void SerializeObjectWithProtoBuf<T>(T SourceObject)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                Serializer.Serialize(ms, SourceObject);
                ms.Flush();
                // ToArray copies the whole stream contents regardless of the current position, so
                // no rewind is needed here.
                SerializedData = ms.ToArray();
            }

            // A fixed 20 is added to the payload length: a 100-byte payload gives ClassSize = 120.
            ClassSize = 4 + 4 + 12;

            if (SerializedData != null)
            {
                ClassSize += SerializedData.Length;
            }
        }

        /// <summary>
        /// Uses ProtoBuffers to deserialize the contents of the SerializedData Property.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public T Deserialize<T>()
        {
            T ReturnBuffer;

            ReturnBuffer = default(T);

            // With a null SerializedData the stream stays empty and the deserializer reads from
            // zero bytes.
            using (MemoryStream ms = new MemoryStream())
            {
                if (SerializedData != null)
                {
                    ms.Write(SerializedData, 0, SerializedData.Length);
                    ms.Flush();
                }

                // Write leaves the position at the end of the data; without the rewind the
                // deserializer would find nothing to read.
                ms.Position = 0;

                ReturnBuffer = Serializer.Deserialize<T>(ms);
            }

            return ReturnBuffer;
        }

        public override string ToString()
        {
            StringBuilder returnValue = new StringBuilder(2048);

            returnValue.AppendFormat("MELRADEXSerialized ObjectType={0}", ObjectType);
            returnValue.AppendFormat(", Method={0}", Method);
            returnValue.AppendFormat(", Flags={0}", Flags);
            returnValue.AppendFormat(", ClassSize={0:n0}", ClassSize);

            if (SerializedData == null)
            {
                returnValue.Append(", SerializedData=(Nothing)");
            }
            else
            {
                returnValue.AppendFormat(", SerializedData.Length={0:n0}", SerializedData.Length);
            }
            return returnValue.ToString();
        }
        #endregion Public Methods
    }
}
