/*
 * Checks ArchiveProcessed and BackupConfigs by planting files with backdated write times under the
 * processed and KMaticFolder folders. The share's folders are then read straight from disk through
 * Remote.
 */
using System;
using System.IO;
using DAL.Extensions;
using Digitiser.Models;
using Digitiser.Tasks;
using Xunit;

namespace Digitiser.Tests
{
    /// <summary>ArchiveProcessed and BackupConfigs against the Azure Files stand-in (share kconfig-tests).</summary>
    public class ShareTests
    {
        /// <summary>The stand-in keeps share paths as folders under its root (.ci/servers.d/41-azurefiles.sh).</summary>
        private static string Remote(string local)
        {
            // The share mirrors the full local path: /a/b.dac maps to the kconfig-tests root plus
            // a/b.dac.
            return "/var/tmp/backend/azurefiles/kconfig-tests/" + Path.GetFullPath(local).TrimStart('/');
        }

        private static string Write(string folder, string name, string text, int daysOld)
        {
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, name);
            File.WriteAllText(file, text);
            File.SetLastWriteTime(file, DateTime.Now.AddDays(-daysOld));
            return file;
        }

        [Fact]
        public void ArchiveProcessedMovesOnlyFilesOlderThanArchivedDaysToTheShare()
        {
            // Any trailing backslash is dropped before the company folder is joined with '/'.
            string folder = QueueLocations.Locations.ProcessedFolder.TrimEnd('\\') + "/" + Env.Company();
            // The files are 31 and 29 days old, on either side of the archive age the test
            // expects.
            string old = Write(folder, "old.dac", "old record", 31), recent = Write(folder, "new.dac", "new record", 29);

            Env.Run<ArchiveProcessed>();

            Assert.False(File.Exists(old));
            Assert.Equal("old record", File.ReadAllText(Remote(old)));
            Assert.True(File.Exists(recent));
            Assert.False(File.Exists(Remote(recent)));
        }

        [Fact]
        public void BackupConfigsCopiesConfigsChangedWithinBackupConfigsDaysUnlessTheShareHasTheSame()
        {
            string folder = QueueLocations.Locations.KMaticFolder.TrimEnd('\\') + "/" + Env.Company() + " K-Matic";
            // changed is 6 days old and differs from its 10-day-old share copy, so the share copy
            // is overwritten. same matches its share copy, whose write time must stay older than 9
            // days. stale, at 8 days old, is not copied at all.
            string changed = Write(folder, "K-config.txt", "\"SRID\":27700", 6), same = Write(folder, "K-Periods.txt", "{}", 0), stale = Write(folder, "k-old.txt", "x", 8);
            Write(Path.GetDirectoryName(Remote(changed)), "K-config.txt", "\"SRID\":4326", 10);
            string sameRemote = Write(Path.GetDirectoryName(Remote(same)), "K-Periods.txt", "{}", 10);

            Env.Run<BackupConfigs>();

            Assert.Equal("\"SRID\":27700", File.ReadAllText(Remote(changed)));
            Assert.True(File.GetLastWriteTime(sameRemote) < DateTime.Now.AddDays(-9));
            Assert.False(File.Exists(Remote(stale)));
        }
    }
}
