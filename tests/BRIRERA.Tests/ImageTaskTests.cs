/*
 * Checks the three image tasks, taken by reflection from the service's own configured task list,
 * against a local image folder, the FTP user's folder as it lies on disk, and the SMTP mailbox
 * folder. The constructor empties the local and FTP folders before each test. Helpers then plant
 * local files of a chosen age, put server copies there through a real FTP upload, read server
 * copies straight from disk and collect recent mails. Each test runs a task with Execute and
 * checks which files reached the server or which mail arrived.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using BRIRERA.Tasks;
using Tasks.Base;
using Xunit;

namespace BRIRERA.Tests
{
    /// <summary>The four tasks as Program loads them (once a process: log4net) from this assembly's App.config.</summary>
    public static class ConfiguredTasks
    {
        /// <summary>
        /// Lazy makes the private static loader run once, on the first Get, so every test reuses
        /// the same task objects; Invoke gets two nulls because the method is static and takes no
        /// arguments.
        /// </summary>
        private static readonly Lazy<List<TaskBase>> Tasks = new Lazy<List<TaskBase>>(() =>
            (List<TaskBase>)Assembly.Load("Tasks.Service").GetType("Tasks.Service.Program")
                .GetMethod("LoadTasksFromApplicationConfig", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null));

        /// <summary>
        /// Single throws when the configuration holds no task of type T or more than one.
        /// </summary>
        public static T Get<T>() where T : TaskBase => Tasks.Value.OfType<T>().Single();
    }

    /// <summary>Runs against the FTP server (.ci/servers.d/60-ftp.sh) and the SMTP server (05-smtp.sh).</summary>
    public class ImageTaskTests
    {
        // The FTP user's folder on disk (60-ftp.sh) and the SMTP server's mailbox (05-smtp.sh).
        private const string FtpFolder = "/var/tmp/backend/ftp/brirera/test-images/";
        private const string Mailbox = "/var/mail/backend/mailbox/new";
        private static readonly string Local = ConfigurationManager.AppSettings["BRIRERAFolderPath"];

        public ImageTaskTests()
        {
            // xUnit builds a new instance for each test, so every test starts with both folders
            // present and holding no files; subfolders are kept, only files are deleted.
            foreach (var folder in new[] { Local, FtpFolder })
            {
                Directory.CreateDirectory(folder);
                foreach (var file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
                {
                    File.Delete(file);
                }
            }
        }

        private static void Image(string name, string content, int daysOld = 0)
        {
            File.WriteAllText(Local + name, content);
            // Backdates the write time: with daysOld 30 the file looks a month old, which the
            // daily upload must skip and the upload of all images must not.
            File.SetLastWriteTime(Local + name, DateTime.Now.AddDays(-daysOld));
        }

        /// <summary>A file put on the server by its FTP user, who may then overwrite it.</summary>
        private static void OnServer(string name, string content)
        {
            // The upload source lies in Local's parent, outside Local, so it is never one of the
            // local images the tasks see.
            File.WriteAllText(Local + "../" + name, content);
            new FTP.FTPHandler("127.0.0.1", "brirera", "brirera-ftp").Upload("/test-images/" + name, Local + "../" + name);
        }

        private static string OnServer(string name)
        {
            return File.Exists(FtpFolder + name) ? File.ReadAllText(FtpFolder + name) : null;
        }

        private static string[] MailsSince(DateTime since)
        {
            return Directory.Exists(Mailbox) ? Directory.GetFiles(Mailbox).Where(f => File.GetLastWriteTimeUtc(f) >= since).Select(File.ReadAllText).ToArray() : new string[0];
        }

        [Fact]
        public void CountImagesEmailsOnlyWhenTheCountsDiffer()
        {
            var since = DateTime.UtcNow.AddSeconds(-1);
            // The first run sees two images here and two on the server, so the counts match and no
            // mail is due. The second run sees three images against two, because notes.txt is not
            // counted.
            Image("a.jpg", "a"); Image("b.jpg", "b"); OnServer("a.jpg", "a"); OnServer("b.jpg", "b");
            ConfiguredTasks.Get<CountImages>().Execute();
            Image("c.jpg", "c"); Image("notes.txt", "not an image");
            ConfiguredTasks.Get<CountImages>().Execute();

            string[] mails = null;
            // Polls up to 40 times at 500 ms, about 20 seconds, and stops once a mismatch mail
            // appears; mails keeps the last result.
            for (int i = 0; i < 40 && (mails = MailsSince(since).Where(m => m.Contains("BRIRERA file mismatch")).ToArray()).Length == 0; i++)
            {
                Thread.Sleep(500);
            }
            // Exactly one mail shows that the first, matching run sent none.
            Assert.Single(mails);
            Assert.Contains("There is 3 files on K-Matic and 2 files on the FTP Server.", mails[0]);
            // Postfix writes ESMTPS into the Received header of a message that came over TLS.
            Assert.Contains("with ESMTPS", mails[0]);
        }

        [Fact]
        public void DailyImageUploaderUploadsRecentMissingAndSyncListedImages()
        {
            // new.jpg is recent and absent on the server, so it is uploaded. there.jpg already
            // exists there and keeps the server copy. listed.jpg also exists but is listed in
            // .sync/sync.db, so the local copy replaces it. old.jpg is 30 days old and stays off
            // the server.
            Image("new.jpg", "new");
            Image("there.jpg", "local"); OnServer("there.jpg", "server");
            Image("listed.jpg", "local"); OnServer("listed.jpg", "server");
            Image("old.jpg", "old", daysOld: 30);
            Directory.CreateDirectory(Local + ".sync");
            File.WriteAllText(Local + ".sync/sync.db", "listed.jpg,1\n");

            ConfiguredTasks.Get<DailyImageUploader>().Execute();

            Assert.Equal("new", OnServer("new.jpg"));
            Assert.Equal("server", OnServer("there.jpg"));
            Assert.Equal("local", OnServer("listed.jpg"));
            Assert.Null(OnServer("old.jpg"));
        }

        [Fact]
        public void UploadAllImagesUploadsEveryMissingImageWhateverItsAge()
        {
            Image("old.jpg", "old", daysOld: 30);

            ConfiguredTasks.Get<UploadAllImages>().Execute();

            Assert.Equal("old", OnServer("old.jpg"));
        }
    }
}
