/*
 * Wraps a Windows event log for one source: Init registers the source under the given log when it
 * is missing and opens the EventLog lazily, each Log overload calls Init before writing one entry,
 * and Dispose releases the handle.
 */
using System;
using System.Diagnostics;

namespace TORBELIO.FSMonitoring.Service.LogWriter
{
    public class EventLogMng : IDisposable
	{
		protected EventLog m_oEventLog = null;
		protected string m_strMachineName;
		protected string m_strLog;
		protected string m_strSource;
		protected System.Collections.Hashtable m_aPersistentErrors = new System.Collections.Hashtable();
		
		
		public EventLogMng(string strMachineName, string strLog, string strSource)
		{
			m_strMachineName = strMachineName;
			m_strLog		 = strLog;
			m_strSource		 = strSource;
		}

		/// <summary>
		/// Uses "." as the machine name, which the EventLog API takes as the local computer.
		/// </summary>
		public EventLogMng(string strLog, string strSource)
		{
			m_strMachineName = ".";
			m_strLog		 = strLog;
			m_strSource		 = strSource;
		}

		~EventLogMng()
		{
			Dispose(false);
		}

		/// <summary>
		/// Any exception, such as missing rights to create the source, is swallowed; success means
		/// only that an EventLog object exists, so repeated calls reuse it.
		/// </summary>
		public virtual bool Init()
		{
			try
			{
				if (!EventLog.SourceExists(m_strSource, m_strMachineName))
				{
					EventSourceCreationData escd_oData = new EventSourceCreationData(m_strSource, m_strLog);
					escd_oData.MachineName = m_strMachineName;
					EventLog.CreateEventSource(escd_oData);
				}

				if (m_oEventLog == null)
				{					
					m_oEventLog = new EventLog(m_strLog, m_strMachineName, m_strSource);
				}
			}
			catch
			{
			}

			return (null == m_oEventLog) ? false : true;
		}

		public bool Log(string strText, EventLogEntryType nType, int nEventId, short nCategory)
		{
			try
			{
				if (Init())
				{
					m_oEventLog.WriteEntry(strText, nType, nEventId, nCategory);
				}
				// Reached also when Init returns false and nothing is written; false comes only
				// from a thrown write.
				return true;					
			}
			catch
			{
			}
			return false;
		}

        public bool Log(string strText, EventLogEntryType nType, int nEventId)
		{
			try
			{
				if (Init())
				{
					m_oEventLog.WriteEntry(strText, nType, nEventId);
				}
				return true;					
			}
			catch
			{
			}
			return false;
		}

		public bool Log(string strText, EventLogEntryType nType)
		{
			return Log(strText, nType, 100);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (disposing && m_oEventLog != null)
			{
                m_oEventLog.Dispose();
            }

			m_oEventLog = null;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
