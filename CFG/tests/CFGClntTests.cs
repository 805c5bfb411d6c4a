/*
 * Checks how CFGClnt reads "tag: value" files. Each case writes text to a temporary file, loads it
 * with OpenCfgFile and then asserts on GetVal. The cases cover trimming, comment removal,
 * case-insensitive lookup where the first duplicate tag wins, unknown tags giving an empty string,
 * a missing file throwing CfgException, and a second load discarding the first file's values.
 */
namespace CFG.Tests
{
    using System.IO;
    using Xunit;

    public class CFGClntTests
    {
        private static CFGClnt Open(string text)
        {
            string path = Path.GetTempFileName();
            File.WriteAllText(path, text);
            CFGClnt cfg = new CFGClnt();
            cfg.OpenCfgFile(path);
            // The file is deleted before any GetVal call, so these tests rely on the values being
            // held in memory once OpenCfgFile returns.
            File.Delete(path);
            return cfg;
        }

        [Fact]
        public void ReadsTagValueLines()
        {
            CFGClnt cfg = Open("DatabaseServer: localhost,1433\nStationID:  7 \n");
            Assert.Equal("localhost,1433", cfg.GetVal("DatabaseServer"));
            Assert.Equal("7", cfg.GetVal("StationID"));
        }

        [Fact]
        public void CommentsAreDropped()
        {
            CFGClnt cfg = Open("# Whole: line\n   # Indented: line\nName: value # after\n");
            // A commented-out tag is stored under neither spelling, and an unknown tag reads back
            // as an empty string rather than null.
            Assert.Equal("", cfg.GetVal("# Whole"));
            Assert.Equal("", cfg.GetVal("Whole"));
            Assert.Equal("", cfg.GetVal("Indented"));
            Assert.Equal("value", cfg.GetVal("Name"));
        }

        [Fact]
        public void TagsMatchInAnyCaseAndTheFirstWins()
        {
            CFGClnt cfg = Open("StationID: first\nSTATIONID: second\n");
            Assert.Equal("first", cfg.GetVal("stationid"));
            Assert.Equal("first", cfg.GetVal("StationId"));
            Assert.Equal("", cfg.GetVal("CustomMsg"));
        }

        [Fact]
        public void MissingFileThrows()
        {
            CFGClnt cfg = new CFGClnt();
            Assert.Throws<CFGClnt.CfgException>(() => cfg.OpenCfgFile(Path.Combine(Path.GetTempPath(), "no-such.cfg")));
        }

        [Fact]
        public void SecondOpenReplacesTheFirst()
        {
            string first = Path.GetTempFileName(), second = Path.GetTempFileName();
            File.WriteAllText(first, "Old: 1\nShared: a\n");
            File.WriteAllText(second, "Shared: b\n");
            CFGClnt cfg = new CFGClnt();
            cfg.OpenCfgFile(first);
            cfg.OpenCfgFile(second);
            File.Delete(first);
            File.Delete(second);
            Assert.Equal("", cfg.GetVal("Old"));
            Assert.Equal("b", cfg.GetVal("Shared"));
        }
    }
}
