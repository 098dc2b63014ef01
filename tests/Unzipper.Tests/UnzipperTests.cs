/*
 * Tests the folder and upload tasks against real folders under the configured roots, blob storage
 * and the file share. NewFolder wipes every root and the local unzip folder, then recreates the
 * second root and one project folder. Write and Zip give each file or entry its own relative name
 * as content, so asserts can tell which file landed where. Folder names end in -pc or -PC,
 * archives are named company~name.zip, and results land in ~Completed or ~Failed. Each task is
 * built lazily once per process; PointCloudsFileStorageUploader runs in a separate AppDomain
 * because it shares PointCloudsUploader's task name.
 */
using System;
using System.Configuration;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Auth;
using Microsoft.Azure.Storage.Blob;
using Tasks.Base;
using Unzipper.Tasks;
using Xunit;

namespace Unzipper.Tests
{
    /// <summary>
    /// The six tasks run with App.config's settings against Azurite and the Azure Files stand-in. The
    /// share "unzippertests" is the stand-in's folder Root, so what the tasks upload lands beside the
    /// -pc folders, as on the mounted share.
    /// </summary>
    public class UnzipperTests
    {
        // UnzipPointClouds is a list of root folders: the share, then a second root.
        private static readonly string[] Roots = ConfigurationManager.AppSettings["UnzipPointClouds"].Split(',');
        /// <summary>
        /// The first root is the share that holds the project folders.
        /// </summary>
        private static readonly string Root = Roots[0];
        /// <summary>
        /// The folder where archives are unzipped locally before upload; the successful unzip test
        /// expects it to be left empty.
        /// </summary>
        private static readonly string LocalUnzip = ConfigurationManager.AppSettings["LocalUnzip"];

        // A task's name is its log4net repository, made once per process: one instance of each.
        private static readonly Lazy<UnzipPointClouds> Unzip = Task(t => new UnzipPointClouds(t, Log("UnzipPointClouds")));
        /// <summary>
        /// Built on first use only, so a test that never touches a task never creates it.
        /// </summary>
        private static readonly Lazy<ProcessReproFiles> Repro = Task(t => new ProcessReproFiles(t, Log("ProcessReproFiles")));
        private static readonly Lazy<FixFileNames> Fix = Task(t => new FixFileNames(t, Log("FixFileNames")));
        private static readonly Lazy<DeleteDelmeFiles> Delme = Task(t => new DeleteDelmeFiles(t, Log("DeleteDelmeFiles")));
        private static readonly Lazy<PointCloudsUploader> Uploader = Task(t => new PointCloudsUploader(t, Log("PointCloudsUploader")));

        /// <summary>
        /// Every task gets a trigger that runs once at start; the tests call Execute directly.
        /// </summary>
        private static Lazy<T> Task<T>(Func<Trigger, T> make)
        {
            return new Lazy<T>(() => make(Trigger.WhenServiceStarts()));
        }

        private static FileInfo Log(string name)
        {
            return new FileInfo("logs/" + name + ".log");
        }

        /// <summary>An empty share with one project folder in it.</summary>
        private static string NewFolder(string name)
        {
            // Removes all roots and the local unzip folder, so no earlier test's files remain.
            foreach (var dir in Roots.Concat(new[] { LocalUnzip }))
                if (Directory.Exists(dir))
                {
                    Directory.Delete(dir, true);
                }
            // The second root is recreated empty for every test; only the first gets the project
            // folder.
            Directory.CreateDirectory(Roots[1]);
            return Directory.CreateDirectory(Path.Combine(Root, name)).FullName;
        }

        /// <summary>Each file holds its own name.</summary>
        private static void Write(string folder, params string[] names)
        {
            foreach (var name in names)
            {
                // Parent folders are created for nested names such as libs/three/three.js.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(folder, name)));
                File.WriteAllText(Path.Combine(folder, name), name);
            }
        }

        private static void Zip(string path, params string[] entries)
        {
            using (var zip = ZipFile.Open(path, ZipArchiveMode.Create))
                foreach (var entry in entries)
                    using (var writer = new StreamWriter(zip.CreateEntry(entry).Open())) writer.Write(entry);
        }

        /// <summary>
        /// A Potree output: loose files, nested library files and point cloud data two folders
        /// deep.
        /// </summary>
        private static readonly string[] Potree = { "index.html", "libs/x.js", "libs/three/three.js",
            "pointclouds/index/cloud.js", "pointclouds/index/data/r/r.bin", "pointclouds/index/data/r/r0/r01.bin" };

        [Fact]
        public void UnzipPointCloudsUploadsTheArchiveToTheShareAndMovesItToCompleted()
        {
            var folder = NewFolder("scan-pc");
            Zip(folder + "/acme~scan1.zip", "a.txt", "sub/b.txt");
            // The stale ~Completed copy is plain text, not an archive, so reading its entries
            // below proves it was replaced.
            Write(folder + "/~Completed", "acme~scan1.zip");

            Unzip.Value.Execute();

            // Uploaded to <share>/scan-pc/<company>; the copy already in ~Completed is replaced.
            Assert.Equal("sub/b.txt", File.ReadAllText(folder + "/acme/sub/b.txt"));
            Assert.Equal("a.txt", File.ReadAllText(folder + "/acme/a.txt"));
            Assert.False(File.Exists(folder + "/acme~scan1.zip"));
            Assert.Equal(new[] { "a.txt", "sub/b.txt" },
                ZipFile.OpenRead(folder + "/~Completed/acme~scan1.zip").Entries.Select(e => e.FullName));
            Assert.Empty(Directory.EnumerateFileSystemEntries(LocalUnzip));
        }

        [Fact]
        public void UnzipPointCloudsMovesTheArchiveToFailedWhenAFileIsNotUploaded()
        {
            var folder = NewFolder("scan-pc");
            Zip(folder + "/acme~scan1.zip", "a.txt", "b.txt");
            // A folder where a.txt should go makes that one upload fail, while b.txt is still
            // uploaded.
            Directory.CreateDirectory(folder + "/acme/a.txt");

            Unzip.Value.Execute();

            Assert.True(File.Exists(folder + "/~Failed/acme~scan1.zip"));
            Assert.False(Directory.Exists(folder + "/~Completed"));
            Assert.Equal("b.txt", File.ReadAllText(folder + "/acme/b.txt"));
        }

        [Fact]
        public void UnzipPointCloudsMovesAnArchiveItCannotReadToFailedAndGoesOn()
        {
            var folder = NewFolder("scan-pc");
            // This "archive" holds plain text and cannot be opened as a zip; the valid one after
            // it must still be processed.
            Write(folder, "acme~broken.zip");
            Zip(folder + "/acme~scan1.zip", "a.txt");

            Unzip.Value.Execute();

            Assert.Equal("acme~broken.zip", File.ReadAllText(folder + "/~Failed/acme~broken.zip"));
            Assert.True(File.Exists(folder + "/~Completed/acme~scan1.zip"));
        }

        [Fact]
        public void UnzipPointCloudsWritesNoEntryOutsideItsUnzipFolder()
        {
            var folder = NewFolder("scan-pc");
            // The entry ../../evil.txt points outside the unzip folder; only ok.txt may appear in
            // acme.
            Zip(folder + "/acme~scan1.zip", "ok.txt", "../../evil.txt");

            Unzip.Value.Execute();

            Assert.Equal(new[] { "ok.txt" }, Directory.GetFiles(folder + "/acme").Select(Path.GetFileName));
            Assert.True(File.Exists(folder + "/~Completed/acme~scan1.zip"));
        }

        [Fact]
        public void PointCloudsUploaderSendsFinishedRunsToBlobStorageAndRemovesWhatWasSent()
        {
            var potree = NewFolder("scan-pc") + "/potree";
            Write(potree + "/run1", Potree);
            Write(potree + "/run1", "convertcomplete.mrk.txt");
            Write(potree + "/run2", "index.html");
            var container = EmptyContainer();

            Uploader.Value.Execute();

            // run2 has no convertcomplete.mrk.* marker and is left alone; the marker stays, claimed.
            Assert.Equal(Sent(), container.ListBlobs(null, true).Cast<CloudBlob>().Select(b => b.Name));
            Assert.Equal("libs/x.js", container.GetBlockBlobReference("run1/libs/x.js").DownloadText());
            // After the upload, run1 holds only the marker, renamed with ".~" and a suffix.
            Assert.StartsWith("convertcomplete.mrk.txt.~", Path.GetFileName(Directory.GetFileSystemEntries(potree + "/run1").Single()));
            Assert.True(File.Exists(potree + "/run2/index.html"));
        }

        private static CloudBlobContainer EmptyContainer()
        {
            // The account is built from the blob endpoint alone; the queue, table and file
            // endpoints are null.
            var account = new CloudStorageAccount(new StorageCredentials(ConfigurationManager.AppSettings["StorageName"],
                ConfigurationManager.AppSettings["StorageKey"]), new Uri(ConfigurationManager.AppSettings["BlobEndpoint"]), null, null, null);
            var container = account.CreateCloudBlobClient().GetContainerReference("unzippertests-pc");
            // The container is emptied blob by blob but kept.
            if (container.Exists())
                foreach (CloudBlob blob in container.ListBlobs(null, true))
                {
                    blob.Delete();
                }
            return container;
        }

        private static IOrderedEnumerable<string> Sent()
        {
            return Potree.Concat(new[] { "convertcomplete.mrk.txt" }).Select(f => "run1/" + f).OrderBy(f => f, StringComparer.Ordinal);
        }

        [Fact]
        public void PointCloudsUploaderSendsAgainWhatFailedToUpload()
        {
            var potree = NewFolder("scan-pc") + "/potree";
            Write(potree + "/run1", Potree);
            Write(potree + "/run1", "convertcomplete.mrk.txt");
            var container = EmptyContainer();
            // The container must exist before the leased placeholder blobs can be written.
            container.CreateIfNotExists();
            // A leased blob refuses the upload: a loose file and a file of a folder sent in one transfer.
            var leased = new[] { "run1/pointclouds/index/cloud.js", "run1/libs/three/three.js" }.Select(n => container.GetBlockBlobReference(n)).ToList();
            // Each placeholder gets empty text and a 15-second lease, so an upload without the
            // lease id fails.
            var leases = leased.Select(b => { b.UploadText(""); return b.AcquireLease(TimeSpan.FromSeconds(15), null); }).ToList();

            // The first run fails on the leased blobs; once the leases are released, the second
            // run must send everything, including the two that failed.
            Assert.ThrowsAny<Exception>(() => Uploader.Value.Execute());
            for (int i = 0; i < leased.Count; i++)
            {
                leased[i].ReleaseLease(AccessCondition.GenerateLeaseCondition(leases[i]));
            }
            Uploader.Value.Execute();

            Assert.Equal(Sent(), container.ListBlobs(null, true).Cast<CloudBlob>().Select(b => b.Name));
            // The formerly leased blobs now hold their file's text instead of the empty
            // placeholder.
            Assert.Equal(new[] { "pointclouds/index/cloud.js", "libs/three/three.js" }, leased.Select(b => b.DownloadText()));
        }

        [Fact]
        public void PointCloudsFileStorageUploaderSendsPotreeFoldersToTheShare()
        {
            var potree = NewFolder("scan-pc") + "/potree";
            Write(potree, Potree);
            // The potree folder on the share is the upload target.
            Directory.CreateDirectory(Root + "/potree");

            RunSendingPotreeToTheShare(RunFileStorageUploader);
        }

        /// <summary>In a domain of its own: it has PointCloudsUploader's task name.</summary>
        private static void RunSendingPotreeToTheShare(CrossAppDomainDelegate run)
        {
            // The new domain reuses this domain's setup, so the same App.config applies; unloading
            // it discards the task made there.
            var domain = AppDomain.CreateDomain("PointCloudsFileStorageUploader", null, AppDomain.CurrentDomain.SetupInformation);
            domain.DoCallBack(run);
            AppDomain.Unload(domain);

            // Files arrive under potree/ztest-pc/<project folder>/ on the share.
            foreach (var file in Potree)
                Assert.Equal(file, File.ReadAllText(Root + "/potree/ztest-pc/scan-pc/" + file));
        }

        private static void RunFileStorageUploader()
        {
            new PointCloudsFileStorageUploader(Trigger.WhenServiceStarts(), Log("PointCloudsFileStorageUploader")).Execute();
        }

        // A folder where a file is to go makes its upload fail: a loose file and a file of a folder sent in one transfer.
        private static readonly string[] Obstacles = { "pointclouds/index/cloud.js", "libs/three/three.js" };

        [Fact]
        public void PointCloudsFileStorageUploaderSendsAgainWhatFailedToUpload()
        {
            Write(NewFolder("scan-pc") + "/potree", Potree);
            foreach (var file in Obstacles)
            {
                // Folders at the target file paths make those two uploads fail.
                Directory.CreateDirectory(Root + "/potree/ztest-pc/scan-pc/" + file);
            }

            RunSendingPotreeToTheShare(RunFileStorageUploaderPastObstacles);
        }

        private static void RunFileStorageUploaderPastObstacles()
        {
            var task = new PointCloudsFileStorageUploader(Trigger.WhenServiceStarts(), Log("PointCloudsFileStorageUploader"));
            Assert.ThrowsAny<Exception>(() => task.Execute());
            foreach (var file in Obstacles)
            {
                Directory.Delete(Root + "/potree/ztest-pc/scan-pc/" + file);
            }
            // The same instance runs again once the obstacles are gone and must send what failed.
            task.Execute();
        }

        [Fact]
        public void ProcessReproFilesTurnsAReproBackIntoTheZip()
        {
            var folder = NewFolder("scan-pc");
            // The existing beta.zip is overwritten: afterwards it holds the .repro file's text.
            Write(folder, "beta~scan2.repro", "beta.zip");

            Repro.Value.Execute();

            Assert.Equal("beta~scan2.repro", File.ReadAllText(folder + "/beta.zip"));
            Assert.False(File.Exists(folder + "/beta~scan2.repro"));
        }

        [Fact]
        public void ProcessReproFilesReadsEachRootFolderOfTheList()
        {
            NewFolder("scan-pc");
            // A project folder under the second root, which ProcessReproFiles must also read.
            var folder = Directory.CreateDirectory(Roots[1] + "/more-pc").FullName;
            Write(folder, "beta~scan2.repro");

            Repro.Value.Execute();

            Assert.Equal("beta~scan2.repro", File.ReadAllText(folder + "/beta.zip"));
        }

        // A second run finds the file it renamed and leaves it as it is.
        [Theory]
        [InlineData(1)]
        [InlineData(2)]
        public void FixFileNamesPutsAHyphenBeforeTheLast28Characters(int runs)
        {
            // An upper-case -PC suffix, the form FixFileNames looks for.
            var folder = NewFolder("scan-PC");
            Write(folder, "SITE0001_scan_20240101_120000_abcdefgh.lep");

            for (int i = 0; i < runs; i++)
            {
                Fix.Value.Execute();
            }

            // "20240101_120000_abcdefgh.lep" is 28 characters, so the hyphen goes right after
            // "scan_".
            Assert.Equal(new[] { "SITE0001_scan_-20240101_120000_abcdefgh.lep" }, Directory.GetFiles(folder).Select(Path.GetFileName));
        }

        [Fact]
        public void DeleteDelmeFilesDeletesOnlyThoseOlderThanAMonth()
        {
            var folder = NewFolder("scan-pc");
            Write(folder, "old.delme", "new.delme");
            // One month and one day old, past the limit; new.delme keeps the current time.
            File.SetLastWriteTime(folder + "/old.delme", DateTime.Now.AddMonths(-1).AddDays(-1));

            Delme.Value.Execute();

            Assert.Equal(new[] { "new.delme" }, Directory.GetFiles(folder).Select(Path.GetFileName));
        }

        [Fact]
        public void APausedFolderIsLeftAlone()
        {
            // -pc for the unzip, repro and delme tasks, -PC for FixFileNames: each task reaches the folder.
            var folder = NewFolder("scan-pc-PC");
            Zip(folder + "/acme~scan1.zip", "a.txt");
            Write(folder, "~pause.txt", "beta~scan2.repro", "old.delme", "SITE0001_scan_20240101_120000_abcdefgh.lep");
            File.SetLastWriteTime(folder + "/old.delme", DateTime.Now.AddYears(-1));
            // GetFileSystemEntries runs now, so this snapshot holds the state before the tasks;
            // only the ordering is deferred.
            var before = Directory.GetFileSystemEntries(folder).OrderBy(f => f);

            Unzip.Value.Execute();
            Repro.Value.Execute();
            Fix.Value.Execute();
            Delme.Value.Execute();

            Assert.Equal(before, Directory.GetFileSystemEntries(folder).OrderBy(f => f));
        }
    }
}
