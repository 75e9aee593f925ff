using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Threading;
using ShortcutInstaller;
using TORBELIO.FSMonitoring;
using TORBELIO.FSMonitoring.Service;
using TORBELIO.FSMonitoring.Service.Common;
using TORBELIO.FSMonitoring.Service.LogWriter;
using Xunit;

namespace FSMonitoring.Tests
{
    [Collection("FSMonitoring")]
    public class LogTests
    {
        [Fact]
        public void FiltersAndLogTypeChooseTheEvents()
        {
            string dir = Temp.NewDir();
            var seen = new List<string>();
            Log handler = (s, e) => { lock (seen) seen.Add(e.Record.RequestID + " " + Path.GetFileName(e.Record.Path)); };
            LogReader reader = LogReader.GetInstance();
            reader.IncludeFilter = dir + "/*.txt";
            reader.ExcludeFilter = dir + "/b";
            reader.LogType = LogType.Write;
            reader.HookDrive(2);
            reader.Loged += handler;
            reader.Start();
            foreach (string name in new[] { "a.txt", "b.log", "c.log", "b.txt" }) File.WriteAllText(Path.Combine(dir, name), "x");
            Thread.Sleep(2500);
            reader.Stop();
            reader.Loged -= handler;
            Assert.Equal(new[] { "WRITE a.txt" }, seen.Distinct());
        }

        [Fact]
        public void EventArgumentKeepsTheRecordsData()
        {
            var record = new LogRecord(7) { Data = new byte[] { 1 }, TransactionStatus = 2 };
            LogRecord copy = new LogReaderArgument(record).Record;
            Assert.Equal(new object[] { record.Data, (byte)2 }, new object[] { copy.Data, copy.TransactionStatus });
        }

        [Fact]
        public void TraceWritesEveryMessageAndDeletesOldAndLargeFiles()
        {
            string dir = Temp.NewDir();
            string old = Path.Combine(dir, "TRC_Y2020_M01_D01_H00.TXT");
            File.WriteAllText(old, "old");
            File.SetLastWriteTime(old, DateTime.Now.AddDays(-3));
            IxrorioTrace.FilesDeleteLimitEn = (int)FileDeleteEnum.Day;
            IxrorioTrace.FilesDeleteLimit = 2;
            IxrorioTrace.DeleteLogFiles = true;
            IxrorioTrace.DeleteBySize = false;
            IxrorioTrace.TracePath = dir;
            Settings.Instance.ConsoleTraceLevel = System.Diagnostics.TraceLevel.Off;
            for (int i = 0; i < 300; i++) IxrorioTrace.Info("line " + i);
            string current = null;
            Assert.True(Temp.WaitFor(() => Directory.GetFiles(dir).Length == 1 && File.ReadAllLines(current = Directory.GetFiles(dir)[0]).Length == 300, 5));
            Assert.NotEqual(old, current);

            string older = Path.Combine(dir, "TRC_Y2020_M01_D02_H00.TXT");
            File.WriteAllText(older, new string('x', 1024 * 1024));
            File.SetLastWriteTime(older, DateTime.Now.AddHours(-5));
            IxrorioTrace.DeleteBySize = true;
            IxrorioTrace.SizeLimit = 1;
            IxrorioTrace.Info("kept");
            Assert.True(Temp.WaitFor(() => !File.Exists(older), 5));
            Assert.True(File.Exists(current));
            File.AppendAllText(current, new string('x', 1024 * 1024));
            IxrorioTrace.Info("more");
            Assert.True(Temp.WaitFor(() => !File.Exists(current), 5));
        }

        [Fact]
        public void QueueSignalsEmptyAfterAnEmptyRange()
        {
            var queue = new FifoQueue<int>(item => true);
            queue.EnqueueRange(new List<int>());
            Assert.True(queue.WaitEmpty(1000));
        }

        [Fact]
        public void InstallPutsTheShortcutOnTheDesktopAndUninstallOrRollbackRemovesIt()
        {
            string link = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "IXRORIO FSMonitoring Einstellungen.lnk");
            var installer = new ShortcutIntaller();
            var state = new Hashtable();
            installer.Context = new InstallContext(null, new[] { "DESKTOP_SHORTCUT=1", "QUICKLAUNCH_SHORTCUT=", "TARGETPATH_PARAM=/opt/fsmon/" });
            installer.Install(state);
            Assert.Contains("URL=/opt/fsmon/PCSFSMonitor.msc", File.ReadAllText(link));
            installer.Uninstall(state);
            Assert.False(File.Exists(link));

            installer.Install(state);
            installer.Rollback(state);
            installer.Context = new InstallContext(null, new[] { "DESKTOP_SHORTCUT=", "QUICKLAUNCH_SHORTCUT=", "TARGETPATH_PARAM=/opt/fsmon/" });
            installer.Install(state);
            Assert.False(File.Exists(link));
        }
    }
}
