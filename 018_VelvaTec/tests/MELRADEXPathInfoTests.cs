using VelvaTec;
using Xunit;

namespace VelvaTec.Tests
{
    // The path parsing that the file jobs (033's ParsePath, copy and backup paths) rest on.
    public class MELRADEXPathInfoTests
    {
        [Fact]
        public void UncPathSplitsIntoShareDirectoryNameAndExtension()
        {
            var p = new MELRADEXPathInfo(@"\\srv\share\dir\sub\file.name.txt\");

            Assert.True(p.IsUNC);
            Assert.Equal(@"\\srv\share\dir\sub\file.name.txt", p.FullPath);
            Assert.Equal(@"\\srv\share", p.DriveOrShare());
            Assert.Equal(@"\\srv\share\", p.DriveOrShare(true));
            Assert.Equal(@"\dir\sub\", p.Directory);
            Assert.Equal("file.name", p.FileName);
            Assert.Equal(".txt", p.FileExt);
            Assert.Equal("file.name.txt", p.FileNameAndExt);
            Assert.Equal("srv", p.ServerName());
            Assert.Equal(@"\\?\UNC\srv\share\dir\sub\file.name.txt", p.InternalPath());
            Assert.Equal(@"\\srv\share\dir\sub\file.name.txt", p.UNCPath);
        }

        [Fact]
        public void DrivePathGetsLongPathPrefixAndRootFileHasRootDirectory()
        {
            var p = new MELRADEXPathInfo(@"C:\file.txt");

            Assert.False(p.IsUNC);
            Assert.Equal("C:", p.DriveOrShare());
            Assert.Equal(@"\", p.Directory);
            Assert.Equal("file", p.FileName);
            Assert.Equal(@"\\?\C:\file.txt", p.InternalPath());
        }

        [Fact]
        public void DrivePathWithForwardSlashesSplitsLikeBackslashes()
        {
            var p = new MELRADEXPathInfo("C:/a/b.txt");

            Assert.Equal(@"C:\a\b.txt", p.FullPath);
            Assert.Equal(@"\a\", p.Directory);
            Assert.Equal("b", p.FileName);
            Assert.Equal(".txt", p.FileExt);
        }

        [Theory]
        [InlineData(@"\\?\C:\a\b.txt", @"C:\a\b.txt", "C:", @"\a\")]
        [InlineData(@"\\?\UNC\srv\share\a\b.txt", @"\\srv\share\a\b.txt", @"\\srv\share", @"\a\")]
        public void LongPathPrefixIsStripped(string path, string fullPath, string driveOrShare, string directory)
        {
            var p = new MELRADEXPathInfo(path);

            Assert.Equal(fullPath, p.FullPath);
            Assert.Equal(driveOrShare, p.DriveOrShare());
            Assert.Equal(directory, p.Directory);
            Assert.Equal("b.txt", p.FileNameAndExt);
            Assert.Equal(path, p.InternalPath());
        }

        [Fact]
        public void BareShareAndServerHaveNoFilePart()
        {
            var share = new MELRADEXPathInfo(@"\\srv\share");
            Assert.Equal(@"\\srv\share", share.DriveOrShare());
            Assert.Equal(@"\", share.Directory);
            Assert.Equal("", share.FileNameAndExt);
            Assert.Equal("", share.FileExt);

            var server = new MELRADEXPathInfo(@"\\srv");
            Assert.Equal(@"\\srv", server.DriveOrShare());
            Assert.Equal("srv", server.ServerName());
            Assert.Equal("", server.FileNameAndExt);
        }

        [Fact]
        public void DotInDirectoryIsNoExtension()
        {
            var p = new MELRADEXPathInfo(@"\\srv\s\a.b\file");

            Assert.Equal("file", p.FileName);
            Assert.Equal("", p.FileExt);
            Assert.Equal(@"\a.b\", p.Directory);
        }

        [Theory]
        [InlineData("ftp://host/dir/file.txt", "ftp://host")]
        [InlineData(@"sftp://host\dir\file.txt", "sftp://host")]
        public void FtpPathUsesSlashesAndKeepsItsForm(string path, string driveOrShare)
        {
            var p = new MELRADEXPathInfo(path);

            Assert.True(p.IsFTP);
            Assert.Equal(driveOrShare, p.DriveOrShare());
            Assert.Equal(driveOrShare + "/", p.DriveOrShare(true));
            Assert.Equal("/dir/", p.Directory);
            Assert.Equal("file.txt", p.FileNameAndExt);
            Assert.Equal(driveOrShare + "/dir/file.txt", p.InternalPath());
        }

        [Fact]
        public void BlobContainerPathIsAzureBlob()
        {
            var p = new MELRADEXPathInfo(@"account:\container\blob.dat");

            Assert.True(p.IsAzureBlob);
            Assert.Equal("account:", p.DriveOrShare());
            Assert.Equal(@"\container\", p.Directory);
            Assert.Equal("blob.dat", p.FileNameAndExt);
        }

        [Fact]
        public void SettingFullPathClearsWhatWasWorkedOutForTheOldPath()
        {
            var p = new MELRADEXPathInfo(@"\\srv\share\a.txt");
            Assert.Equal(@"\\?\UNC\srv\share\a.txt", p.InternalPath());

            p.FullPath = @"D:\x\y.doc";

            Assert.False(p.IsUNC);
            Assert.Equal("D:", p.DriveOrShare());
            Assert.Equal(@"\\?\D:\x\y.doc", p.InternalPath());
        }

        [Fact]
        public void SegmentsCountUncWithoutLeadingSlashesAndPastTheEndIsEmpty()
        {
            var p = new MELRADEXPathInfo(@"\\srv\share\a");

            Assert.Equal(3, p.Segments());
            Assert.Equal("share", p.Segment(2));
            Assert.Equal("", p.Segment(4));
        }
    }
}
