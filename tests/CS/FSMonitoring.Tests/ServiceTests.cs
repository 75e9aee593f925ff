using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using TORBELIO.FSMonitoring.Client.FSMonSheet;
using TORBELIO.FSMonitoring.Service.Common;
using Xunit;

namespace FSMonitoring.Tests
{
    /// <summary>
    /// The service under mono-service in its own folder, driven from this process through 017's ClientChannel.
    /// </summary>
    internal sealed class Service : IDisposable
    {
        public readonly string Dir = Temp.NewDir();
        public readonly StringBuilder Output = new StringBuilder();
        private readonly Process _process;

        public Service(string settings = "", int waitSeconds = 15)
        {
            foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
            {
                if (file.EndsWith(".dll") || file.EndsWith(".exe")) File.Copy(file, Path.Combine(Dir, Path.GetFileName(file)));
            }
            File.WriteAllText(Path.Combine(Dir, "FSMonitoring.settings.xml"), "<Settings>" + settings + "</Settings>");
            var start = new ProcessStartInfo("mono-service", string.Format("--no-daemon -d:{0} -l:{0}/lock {0}/FSMonitoring.exe", Dir));
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            start.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + Dir + "/eventlog";
            _process = Process.Start(start);
            _process.OutputDataReceived += (s, e) => { lock (Output) Output.AppendLine(e.Data); };
            _process.BeginOutputReadLine();
            Temp.WaitFor(() => new ClientChannel().IsChannelReady, waitSeconds);
            Thread.Sleep(1000); // mono-service takes TERM only once OnStart has returned
        }

        public void Dispose()
        {
            Process.Start("kill", "-TERM " + _process.Id).WaitForExit();
            _process.WaitForExit(10000);
        }
    }

    internal static class Temp
    {
        public static string NewDir()
        {
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fsmon-" + Guid.NewGuid().ToString("N"))).FullName;
        }

        public static bool WaitFor(Func<bool> done, int seconds)
        {
            for (int i = 0; i < seconds * 10 && !done(); i++) Thread.Sleep(100);
            return done();
        }
    }

    [CollectionDefinition("FSMonitoring", DisableParallelization = true)]
    public class FSMonitoringCollection
    {
    }

    [Collection("FSMonitoring")]
    public class ServiceTests
    {
        [Fact]
        public void StartsWithinTheTrialOnly()
        {
            string licence = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TORBELIO", "Licensing", "TestApp.lic");
            string saved = File.Exists(licence) ? File.ReadAllText(licence) : null;
            Directory.CreateDirectory(Path.GetDirectoryName(licence));
            try
            {
                File.WriteAllText(licence, "FirstStart=" + DateTime.Today.AddDays(-14).ToString("yyyy-MM-dd") + "\n");
                using (new Service(waitSeconds: 4)) Assert.False(new ClientChannel().IsChannelReady);
                File.WriteAllText(licence, "FirstStart=" + DateTime.Today.AddDays(-13).ToString("yyyy-MM-dd") + "\n");
                using (new Service()) Assert.Equal(SERVICE_STATE.SERVICE_STOPPED, new ClientChannel().Status);
            }
            finally
            {
                if (saved == null) File.Delete(licence); else File.WriteAllText(licence, saved);
            }
        }

        [Fact]
        public void ClientDrivesTheServiceAndFileActivityIsTraced()
        {
            string watched = Temp.NewDir();
            string file = Path.Combine(watched, "a.txt");
            Directory.CreateDirectory(Path.Combine(watched, "skip"));
            var builtBeforeTheService = new ClientChannel();
            using (var service = new Service("<EventLogTraceLevel>Info</EventLogTraceLevel>"))
            {
                Assert.False(builtBeforeTheService.IsChannelReady);
                var client = new ClientChannel();
                client.IncludeFilter = watched;
                client.ExcludeFilter = Path.Combine(watched, "skip");
                client.LogType = LogType.All;
                client.FilesDeleteLimit = 3;
                client.FileCreatePeriod = 2;
                client.LogDelete = true;
                client.HookDrive(2);
                client.Start();
                Assert.Equal(new object[] { watched, Path.Combine(watched, "skip"), LogType.All, 3, 2, true, 4L, 0, "Trace", true, SERVICE_STATE.SERVICE_RUNNING },
                    new object[] { client.IncludeFilter, client.ExcludeFilter, client.LogType, client.FilesDeleteLimit, client.FileCreatePeriod, client.LogDelete, client.CurrentDriveMask, client.AllDrives.Count, client.LogDirectory, client.IsRunning, client.Status });

                File.WriteAllText(file, "hello");
                File.WriteAllText(Path.Combine(watched, "skip", "b.txt"), "x");
                Thread.Sleep(1500);
                File.Delete(file);
                string trace = null;
                Assert.True(Temp.WaitFor(() => (trace = string.Concat(Array.ConvertAll(Directory.GetFiles(service.Dir + "/Trace"), File.ReadAllText))).Contains("|IRP_MJ_CLOSE|" + file + "|Delete"), 10));
                Assert.Contains("|0|unknown|IRP_MJ_CREATE|" + file + "|Create", trace);
                Assert.Contains("|0|unknown|WRITE|" + file + "|Offset: 0 Length: 5", trace);
                Assert.DoesNotContain("b.txt", trace);
                Assert.Contains("|0|unknown|WRITE|" + file + "|Offset: 0 Length: 5", service.Output.ToString());
                Assert.Contains(Directory.GetFiles(service.Dir + "/eventlog", "*", SearchOption.AllDirectories), f => File.ReadAllText(f).Contains(file));

                client.Stop();
                client.UnhookDrive(2);
                client.LogDirectory = "Trace2";
                Assert.Equal(new object[] { false, 0L, "Trace2" }, new object[] { client.IsRunning, client.CurrentDriveMask, client.LogDirectory });
            }
        }
    }
}
