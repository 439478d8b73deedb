/*
 * Thin static helpers that run blocking directory and file calls on background tasks, plus a
 * setter for the shared MELRADEXBase and base objects.
 */
namespace VelvaTec
{
    using LandaRia;
    using SPIStdBaseWLib;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Threading.Tasks;

    public class IOHelper
    {
        /// <summary>
        /// Goes through the cMELRADEX setter, so once an instance exists a different one is ignored
        /// and only logged; g_cBaseW is replaced on every call.
        /// </summary>
        public static void SetMELRADEXBase(MELRADEXBase clsMELRADEX, SPIBaseW clsBaseW)
        {
            MELRADEXBaseSource.cMELRADEX = clsMELRADEX;
            g_cBaseW = clsBaseW;
        }

        /// <summary>
        /// Directory.EnumerateDirectories returns a lazy sequence, so the task only starts the
        /// enumeration; most entries are read when the caller iterates the result.
        /// </summary>
        public static async Task<IEnumerable<string>> EnumerateDirectoriesAsync(string path, string searchPattern, SearchOption searchOption)
        {
            IEnumerable<string> SubFolders = null;
            await Task.Factory.StartNew(() =>
            {
                SubFolders = Directory.EnumerateDirectories(path, searchPattern, searchOption);
            }, TaskCreationOptions.LongRunning);
            return SubFolders;
        }

        public static async Task<IEnumerable<string>> EnumerateFilesAsync(string path, string searchPattern)
        {
            IEnumerable<string> Files = null;
            await Task.Factory.StartNew(() =>
            {
                Files = Directory.EnumerateFiles(path, searchPattern);
            }, TaskCreationOptions.LongRunning);
            return Files;
        }


        /// <summary>
        /// Always returns true; a write failure surfaces as an exception from the await.
        /// </summary>
        public static async Task<bool> WriteAllLinesAsync(string path, IEnumerable<string> contents)
        {
            await Task.Run(() =>
            {
                File.WriteAllLines(path, contents);
            });
            return true;
        }

        public static SPIBaseW g_cBaseW = null;

    }
}
