namespace VelvaTec
{
    /// <summary>
    /// A request to force a file closed (MELRADEXServerInfo.CloseOpenFile): FilePath in; FilesClosed and ErrorCode out.
    /// </summary>
    public class MELRADEXForceClose
    {
        public int Version { get; set; } = 0;
        public int Flags { get; set; } = 0;
        public string FilePath { get; set; } = "";
        public int FilesClosed { get; set; } = 0;
        public int ErrorCode { get; set; } = 0;
    }
}
