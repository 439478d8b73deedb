/*
 * Holds one stream header taken from a WIN32_STREAM_ID: the four native fields plus a name, an
 * offset and processing flags that other code fills in. GetWin32StreamId turns it back into the
 * native struct, and ToString formats it for logs.
 */
namespace VelvaTec
{
    using ElvaVo;
    using static ElvaVo.WinAPIs;
    using System;
    using System.Linq;
    using System.Text;

    public class FileStreamHeader
    {
        /// <summary>
        /// Copies only the four fields the struct carries; StreamName, StreamOffset, IsDataStream,
        /// ProcessStream and StreamDescription keep their defaults until set.
        /// </summary>
        public FileStreamHeader(WIN32_STREAM_ID HdrStruc)
        {
            StreamId= HdrStruc.dwStreamId;
            StreamAttributes = HdrStruc.dwStreamAttributes;
            Size = HdrStruc.Size;
            StreamNameLength = HdrStruc.dwStreamNameSize;
        }
        public StreamIds StreamId { get; set; }
        public StreamAttributes StreamAttributes { get; set; }
        public long Size { get; set; } = 0;
        public string StreamName { get; set; }
        public int StreamNameLength { get; set; } = 0;
        public long StreamOffset { get; set; } = 0;
        public bool IsDataStream { get; set; } = false;
        public bool ProcessStream { get; set; } =  false;
        public string StreamDescription { get; set; }


        /// <summary>
        /// Rebuilds the struct from the four native fields only, so StreamName and StreamOffset are
        /// not carried into it.
        /// </summary>
        public WIN32_STREAM_ID GetWin32StreamId()
        {
            return new WIN32_STREAM_ID()
            {
                dwStreamAttributes = this.StreamAttributes,
                dwStreamId = this.StreamId,
                dwStreamNameSize = this.StreamNameLength,
                Size = this.Size
            };
        }
        /// <summary>
        /// Produces two lines; sizes and offsets use the "n0" format, which adds the current
        /// culture's group separators.
        /// </summary>
        public override string ToString()
        {
            StringBuilder s = new StringBuilder();
            s.AppendFormat("FileStreamHeader Type={0}", this.StreamDescription);
            s.AppendFormat(", StreamId={0}", this.StreamId.ToString());
            s.AppendFormat(", Length={0:n0}", this.Size);
            s.AppendFormat(", Attributes={0}", this.StreamAttributes);
            s.Append(Environment.NewLine);
            s.AppendFormat("    StreamName={0}", this.StreamName);
            s.AppendFormat(", StreamNameLength={0:n0}", this.StreamNameLength);
            s.AppendFormat(", Offset={0:n0}", this.StreamOffset);
            s.AppendFormat(", ProcessStream={0}", this.ProcessStream);
            return s.ToString();
        }
    }
}
