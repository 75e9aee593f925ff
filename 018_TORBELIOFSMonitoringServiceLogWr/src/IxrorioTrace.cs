/*
 * Routes trace messages from static helpers through one shared instance to the console, the
 * Windows event log and hourly text files. Trace and the Format variants enqueue a TraceObj into a
 * FifoQueue, whose pool workers call OnTrace; OnTrace checks each message against per-sink levels
 * from Common.Settings and passes it to the console, EventLogMng and FileTrace. FileTrace appends
 * under a static lock and then prunes old trace files by age or by total size. Retention values
 * start from Settings and can be overridden through the static setters.
 */
using System;
using System.IO;
using System.Diagnostics;

namespace TORBELIO.FSMonitoring.Service.LogWriter
{
	public class IxrorioTrace : IDisposable
	{
		protected const string FMT_TRACEFILE_NAME = "TRC_Y{0}_M{1:00}_D{2:00}_H{3:00}.TXT";
		protected const string FMT_TRACEFILE_INFO = "[{0:g}](TID:{1})";
		protected const string MASK_TRACEFILE_NAME = "TRC_Y*_M*_D*_H*.TXT";
		/// <summary>
		/// Static, so only the first instance to run Init sets up the path, event log and queue;
		/// TracePath clears it to allow another.
		/// </summary>
		protected static bool _initialized = false;
	    /// <summary>
	    /// Built when the type is first used, so the first call to any static Trace helper sets up
	    /// the sinks.
	    /// </summary>
	    protected static IxrorioTrace g_tracer = new IxrorioTrace(); 

        protected FifoQueue<TraceObj> _eventBuffer;
		protected EventLogMng _eventLog;
		protected string _tracePath;
		protected string _traceFileName;
		protected string _eventLogSource;
	    /// <summary>
	    /// Start of the hour in which the current file name was chosen; together with a null
	    /// _traceFileName, MinValue makes the first write pick a name.
	    /// </summary>
	    protected DateTime _lastTimeFileCreate = DateTime.MinValue;
		protected DateTime _lastTimeFilesDelete = DateTime.MinValue;
        protected static object _lock = new object();
        protected bool flag;

		protected class TraceObj
		{
			public TraceLevel TraceLevel;
			public int ThreadId;
			public string Text = "";
			public TraceObj(TraceLevel level, string text)
			{
				TraceLevel = level;	
				Text = text + Environment.NewLine;
			}
		}

        /// <summary>
        /// Read from Settings once when the type is initialised; later changes come only through
        /// the static setters below.
        /// </summary>
        private static int _fileCreatePeriod = Common.Settings.Instance.FileCreatePeriod;
        private static bool _deleteLogFiles = Common.Settings.Instance.DeleteLogFiles;
        private static int _filesDeleteLimit = Common.Settings.Instance.FilesDeleteLimit;
        private static bool _deleteBySize = Common.Settings.Instance.DeleteBySize;
        private static int _sizeLimit = Common.Settings.Instance.SizeLimit;
        private static int _filesDeleteLimitEn = Common.Settings.Instance.FilesDeleteLimitEnum;

        public IxrorioTrace()
		{
            try
            {
                // Failures are swallowed; _initialized then stays false and DoTrace drops every
                // message.
                Init();
            }
            catch (Exception)
            {
            }
		}

        internal void Init()
        {
            if (!_initialized)
            {
                Common.Settings settings = Common.Settings.Instance;
                // The configured directory is taken relative to the application base directory
                // unless it is rooted, in which case Path.Combine returns it as is.
                _tracePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings.FileDirectory);
                _eventLogSource = settings.EventLogSource;

                CreateTraceDir();

                _eventLog = new EventLogMng("Application", _eventLogSource);
                _eventBuffer = new FifoQueue<TraceObj>(new FifoQueue<TraceObj>.QueueCallBack(OnTrace));

                _initialized = true;                
            }
        }

        ~IxrorioTrace()
		{
			Dispose(false);
		}

		protected void DoTrace(TraceLevel traceLevel, string strMessage)
		{
			// Messages are dropped while the tracer is not initialised; no caller sees an error.
			if (_initialized)
			{
				try
				{
                    _eventBuffer.Enqueue(new TraceObj(traceLevel, strMessage));
				}
                catch (Exception)
                {
                }
			}
		}

		/// <summary>
		/// Runs on the queue's pool workers, so messages can reach the sinks out of order. Each
		/// sink compares with its own level, where 0 (Off) disables it: a Warning passes a level of
		/// Info, but an Info is dropped at level Warning.
		/// </summary>
		protected bool OnTrace(object msg)
		{
			TraceObj to = msg as TraceObj;

            Common.Settings settings = Common.Settings.Instance;

			if (to != null)
			{
				if (settings.ConsoleTraceLevel != 0 && to.TraceLevel <= settings.ConsoleTraceLevel)
				{
					string str = string.Format("{0} : {1}", DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss"), to.Text);
					Console.WriteLine(str);
				}

				if (settings.EventLogTraceLevel != 0 && to.TraceLevel <= settings.EventLogTraceLevel)
				{
					// Only Error becomes an Error entry; warnings are written as Information.
					_eventLog.Log(to.Text, (TraceLevel.Error == to.TraceLevel) ? EventLogEntryType.Error : EventLogEntryType.Information);
				}

				if (settings.FileTraceLevel != 0 && to.TraceLevel <= settings.FileTraceLevel)
				{
					FileTrace(to);
				}
			}

			return true;
		}

		protected void CreateTraceDir()
		{
			try
			{
				if (!Directory.Exists(_tracePath))
				{
					Directory.CreateDirectory(_tracePath);
				}
			}
			catch
			{
			}
		}

		protected void FileTrace(TraceObj i_traceObj)
		{
			// Hours since the current file's hour began, not since its first write: a file named
			// at 14:35 counts from 14:00, so with a period of 1 a message at 15:02 (1.03 hours)
			// opens an _H15 file.
			double td_hours = (DateTime.Now - _lastTimeFileCreate).TotalHours;
			StreamWriter stw = null;
			FileStream fs;

			// The create period counts in hours, as the hourly file names do.
			if (_traceFileName == null || td_hours >= _fileCreatePeriod)
			{
				DateTime dtNow = DateTime.Now;
                _lastTimeFileCreate = new DateTime(dtNow.Year, dtNow.Month, dtNow.Day, dtNow.Hour, 0, 0);

				_traceFileName = string.Format(FMT_TRACEFILE_NAME, 
					_lastTimeFileCreate.Year,
					_lastTimeFileCreate.Month,
					_lastTimeFileCreate.Day,
					_lastTimeFileCreate.Hour);
			}

            // Up to three pool threads run OnTrace at once; they write one after another.
            lock (_lock)
            {
                flag = true;
                try
                {
                    string strFileName = Path.Combine(_tracePath, _traceFileName);
                    fs = new FileStream(strFileName, FileMode.Append, FileAccess.Write, FileShare.Read);
                    stw = new StreamWriter(fs);

                    stw.Write(i_traceObj.Text);
                }
                catch
                {
                }
                finally
                {
                    if (stw != null)
                    {
                        stw.Close();
                    }
                    flag = false;
                }
                // Cleanup runs after every write, whether or not the write succeeded.
                DeleteObsoleteFiles();
            }
		}

		/// <summary>
		/// Called under _lock after every write. At most once an hour it deletes trace files whose
		/// creation time is older than the limit; in between, if size deletion is on, it removes
		/// the oldest files one by one until their total falls under the limit in MB.
		/// </summary>
		protected void DeleteObsoleteFiles()
		{
		    if (!_deleteLogFiles)
            {
                return;
            }

			double td_hours = (DateTime.Now - _lastTimeFilesDelete).TotalHours;
			DirectoryInfo di = new DirectoryInfo(_tracePath);
            FileInfo[] aFi = di.GetFiles(MASK_TRACEFILE_NAME);
			DateTime dtLimit, dtCreate;

			if (td_hours >= 1.0) // Deleting by time is made not more then once an hour.
			{
                    // For example a limit of 3 in days gives 72 hours, so files created more than
                    // three days ago are deleted.
                    dtLimit = DateTime.Now - new TimeSpan(TranslatePeriodToHours(_filesDeleteLimit), 0, 0);
                    _lastTimeFilesDelete = DateTime.Now;

                    foreach (FileInfo fi in aFi)
                    {
                        try
                        {
                            dtCreate = fi.CreationTime;
                            if (dtCreate < dtLimit)
                            {
                                File.Delete(fi.FullName);
                            }
                        }
                        catch
                        {
                        }
                    }
			}
			else
			{
				if (_deleteBySize) // Deleting if cumulative lengths of files greater than the limit. 
				{
                    decimal lenTotal;

                    while (true)
                    {
                        aFi = di.GetFiles(MASK_TRACEFILE_NAME);
                        lenTotal = new decimal(0);

                        foreach (FileInfo fi in aFi)
                        {
                            // Summing stops as soon as the limit is reached, since the total only
                            // decides whether to delete: with a 10 MB limit and files of 6 and 5
                            // MB, 11 ≥ 10 and the oldest goes.
                            lenTotal += GetMbFileSize(fi.Length);
                            if (lenTotal >= _sizeLimit)
                            {
                                break;
                            }
                        }

                        if (lenTotal < _sizeLimit)
                        {
                            break;
                        }

                        // A size deletion also restarts the hour, which postpones the next age
                        // pass.
                        _lastTimeFilesDelete = DateTime.Now;

                        // The oldest file is deleted first, so the newest trace data is kept.
                        if (aFi.Length == 0)
                        {
                            break;
                        }
                        Array.Sort(aFi, (a, b) => a.CreationTime.CompareTo(b.CreationTime));

                        try
                        {
                            File.Delete(aFi[0].FullName);
                        }
                        catch
                        {
                            // A file that cannot be deleted ends the loop; without this it would
                            // stay the oldest and be retried forever.
                            break;
                        }
                    }
				}
			}
		}

        private static decimal GetMbFileSize(long length)
        {
            // Converts bytes to MB as a decimal: 524288 bytes gives 0.5.
            return Decimal.Divide(length, 1024 * 1024);
        }

        private static int TranslatePeriodToHours(int deleteLimit)
        {
            // Unknown units leave the limit as hours; Week turns 2 into 336, and Month uses the
            // current month's length, so 1 in a 30-day month is 720 hours.
            int retPeriod = 1;

            // The unit comes from _filesDeleteLimitEn: this is the delete limit's unit.
            switch(_filesDeleteLimitEn)
            {
                case (int)TORBELIO.FSMonitoring.FileDeleteEnum.Day:
                    retPeriod = deleteLimit * 24;
                    break;
                
                case (int)TORBELIO.FSMonitoring.FileDeleteEnum.Week:
                    retPeriod = deleteLimit * 168; // 24 * 7
                    break;
                
                case (int)TORBELIO.FSMonitoring.FileDeleteEnum.Month:
                    retPeriod = deleteLimit * (DateTime.DaysInMonth(DateTime.Today.Year, DateTime.Today.Month) * 24);
                    break;
                
                default:
                    retPeriod = deleteLimit;
                    break;
            }

            return retPeriod;
        }

		protected static DateTime GetCreationTime(string i_strName)
		{
			string[] astrSplit = i_strName.Split(new char[] {'_', '.'});

			int Y = int.Parse(astrSplit[1].Substring(1));
			int M = int.Parse(astrSplit[2].Substring(1));
			int D = int.Parse(astrSplit[3].Substring(1));
			int H = int.Parse(astrSplit[4].Substring(1));
			
			return new DateTime(Y, M, D, H, 0, 0);
		}

		protected virtual void Dispose(bool disposing)
		{
            if (_eventBuffer != null)
			{
				_eventBuffer.Dispose();
			}

			if (_eventLog != null)
			{
				_eventLog.Dispose();
			}

            _eventBuffer = null;
			_eventLog = null;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

        public static void Trace(TraceLevel traceLevel, string strMessage)
        {
            g_tracer.DoTrace(traceLevel, strMessage);
		}

		public static void TraceFormat(TraceLevel traceLevel, string strFormat, params object[] argv)
		{
			try
			{                
				// A format string that does not match its arguments throws FormatException here,
				// and the message is silently dropped.
				string str = string.Format(strFormat, argv);
				Trace(traceLevel, str);
			}
			catch (Exception)
			{
			}
		}

		public static void Info(string strMessage)
		{
			Trace(TraceLevel.Info, strMessage);
		}

		public static void InfoFormat(string strFormat, params object[] argv)
		{
			TraceFormat(TraceLevel.Info, strFormat, argv);
		}

		public static void Warning(string strMessage)
		{
			Trace(TraceLevel.Warning, strMessage);
		}

		public static void WarningFormat(string strFormat, params object[] argv)
		{
			TraceFormat(TraceLevel.Warning, strFormat, argv);
		}

		public static void Error(string strMessage)
		{
			Trace(TraceLevel.Error, strMessage);
		}

		public static void ErrorFormat(string strFormat, params object[] argv)
		{
			TraceFormat(TraceLevel.Error, strFormat, argv);
		}
		
		public static void DebugMsg(string strMessage)
		{
		}

		public static void DebugMsgFormat(string strFormat, params object[] argv)
		{
		}

		public static string FullPath
		{
			get {
                return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Common.Settings.Instance.FileDirectory);
			}
		}

		public static string TracePath
		{
			get  {
				return Common.Settings.Instance.FileDirectory;
			}
			// Stores the directory in Settings, clears _initialized and builds a new shared
			// tracer, whose Init creates the directory, event log and queue for the new path.
			set	{
				Common.Settings.Instance.FileDirectory = value;
				_initialized = false;
                g_tracer = new IxrorioTrace(); 
			}
		}

        public static int FileCreatePeriod
        {
            set
            {
                _fileCreatePeriod = value;
            }
        }

        public static bool DeleteLogFiles
        {
            set
            {
                _deleteLogFiles = value;
            }
        }

        public static int FilesDeleteLimit
        {
            set
            {
                _filesDeleteLimit = value;
            }
        }

        public static int FilesDeleteLimitEn
        {
            set
            {
                _filesDeleteLimitEn = value;
            }
        }

        public static bool DeleteBySize
        {
            set
            {
                _deleteBySize = value;
            }
        }

        public static int SizeLimit
        {
            set
            {
                _sizeLimit = value;
            }
        }
	}
}
