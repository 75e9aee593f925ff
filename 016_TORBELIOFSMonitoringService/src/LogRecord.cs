/*
 * Models one file-system log entry. A record is usually created with an id and the current local
 * time, then filled by SetInfo from up to five positional strings: process, request, path, info
 * and result. SetInfo also works out the LogType, and later items depend on what earlier items
 * set. Custom ISerializable support writes only offset, length, id, process, path, time, data and
 * transaction status. Request id, info, sid, operation result and log type therefore come back
 * null or default after a round trip.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;

namespace TORBELIO.FSMonitoring.Service
{
    using TORBELIO.FSMonitoring.Service.Common;

    [Serializable]
    public class LogRecord
		: ISerializable
    {
        [NonSerialized]
        private const string READ_TYPE = "READ";
        [NonSerialized]
        private const string WRITE_TYPE = "WRITE";
        /// <summary>
        /// Assigned only in constructors; the parameterless one leaves it 0.
        /// </summary>
        private readonly uint _recordID;
        private int _processID;
        private string _processName;
        private string _requestID;
        private string _path;
        [NonSerialized]
        private string _info;
        [NonSerialized]
        private string _sid;
        [NonSerialized]
        private string _operationResult;
        private int _offset;
        private int _lenght;
        [NonSerialized]
        private LogType _logType;
        private readonly DateTime _dateTime;
        private byte _transactionStatus;
        private byte[] _data;

		/// <summary>
		/// Copies every field, including ones serialization drops, but the Data array reference is
		/// shared, so editing its bytes affects both records; a null argument throws
		/// NullReferenceException.
		/// </summary>
		public LogRecord(LogRecord record)
		{
            _recordID = record._recordID;
            _processID = record._processID;
			_processName = record._processName;
            _requestID = record._requestID;
            _path = record._path;
            _operationResult = record._operationResult;
            _info = record._info;
            _offset = record.Offset;
            _lenght = record.Lenght;
            _logType = record.LogType;
            _sid = record._sid;
            _dateTime = record.DateTime;
            _data = record._data;
            _transactionStatus = record._transactionStatus;
		}

        /// <summary>
        /// Reads the same keys GetObjectData writes, so any key renamed on one side must be renamed
        /// on the other.
        /// </summary>
        public LogRecord(SerializationInfo info, StreamingContext ctxt)
        {
            _offset = info.GetInt32("Offset");
            _lenght = info.GetInt32("Lenght");

            _recordID = info.GetUInt32("RecordID");
            _processID = info.GetInt32("ProcessID");
            _processName = info.GetString("ProcessName");
            _path = info.GetString("Path");
            _dateTime = info.GetDateTime("DateTime");
            _data = (byte[])info.GetValue("Data", typeof(byte[]));
            _transactionStatus = info.GetByte("TransactionStatus");
        }

        public byte TransactionStatus
        {
            get
            {
                return _transactionStatus;
            }
            set
            {
                _transactionStatus = value;
            }
        }

        /// <summary>
        /// Leaves every field at its default, e.g. RecordID 0 and DateTime.MinValue.
        /// </summary>
        public LogRecord()
        {
        }

        public LogRecord(uint recordId)
        {
            _recordID = recordId;
            // Stamped once with local time at construction; the field is readonly afterwards.
            _dateTime = DateTime.Now;
        }

        /// <summary>
        /// Items are matched by position, and elements past index 4 are ignored. A null or empty
        /// item leaves its fields untouched. The order matters because the info case reads the
        /// LogType set by the request and path cases.
        /// </summary>
        public void SetInfo( string[] items, bool includeSid)
        {
            if (items == null)
                return;

            var count = 0;
            foreach (var item in items)
            {
                switch (count++)
                {
                    //process
                    case 0:
                        if (string.IsNullOrEmpty(item))
                            break;

                        // "app:42:X" gives name "app", id 42 and, when includeSid is true, sid
                        // "X". An item without a colon throws IndexOutOfRangeException, and a
                        // non-numeric id throws FormatException.
                        var processInfo = item.Split(':');
                        _processName = processInfo[0];
                        _processID = Convert.ToInt32(processInfo[1]);

                        if (processInfo.Length > 2 && includeSid)
                        {
                            _sid = processInfo[2];
                        }

                        break;
                    //request id
                    case 1:
                        if (string.IsNullOrEmpty(item))
                            break;

                        _requestID = item;
                        // Case-sensitive substring test with READ checked first. "FAST_READ"
                        // becomes request id "READ" with type Read.
                        if (item.Contains(READ_TYPE))
                        {
                            _requestID = READ_TYPE;
                            _logType = LogType.Read;
                        }
                        else if (item.Contains(WRITE_TYPE))
                        {
                            _requestID = WRITE_TYPE;
                            _logType = LogType.Write;
                        }
                        else
                        {
                            // The whole item is kept as request id; the type becomes Open only if
                            // a process name is already known.
                            _requestID = item;
                            if (_processName != null)
                                _logType = LogType.Open;
                        }
                        break;
                    //path
                    case 2:
                        if (string.IsNullOrEmpty(item))
                            break;

                        _path = item;
                        // A process named SYSTEM in any letter case, or any path containing "$",
                        // overrides the type from the request item with Security.
                        if (string.Compare(_processName, "SYSTEM", true) == 0 || item.Contains("$"))
                            _logType = LogType.Security;

                        break;
                    //info
                    case 3:
                        if (string.IsNullOrEmpty(item))
                            break;
                        // Drops everything from the first NUL character on, so "abc\0xyz" becomes
                        // "abc".
                        var index = item.IndexOf((char)0);
                        _info = index >= 0 ? item.Remove(index, item.Length - index) : item;
                        if (string.IsNullOrEmpty(_info))
                            break;

                        var infoItems = _info.Split(' ');
                        // Needs exactly four space-separated tokens on a Read, Write or Security
                        // record. For "off 4096 len 512", tokens 1 and 3 give offset 4096 and
                        // length 512. Open records keep offset and length at 0.
                        if (infoItems.Length == 4 && (LogType == LogType.Write || LogType == LogType.Read || LogType == LogType.Security))
                        {
                            _offset = Convert.ToInt32(infoItems[1]);
                            _lenght = Convert.ToInt32(infoItems[3]);
                        }
                        break;
                    //result
                    case 4:
                        if (string.IsNullOrEmpty(item))
                            break;

                        // Stored verbatim; it is not serialized.
                        _operationResult = item;
                        break;
                }



            }
        }

        /// <summary>
        /// Set only when SetInfo got includeSid true and the process item had a third colon part.
        /// </summary>
        public string Sid
        {
            get { return _sid; }
        }

        public int Offset
        {
            get
            {
                return _offset;
            }
        }

        public int Lenght
        {
            get
            {
                return _lenght;
            }
        }

        public uint RecordID
        {
            get
            {
                return _recordID;
            }
        }

        public int ProcessID
        {
            get
            {
                return _processID;
            }
        }

        public string ProcessName
        {
            get
            {
                return _processName;
            }
        }

        public string RequestID
        {
            get
            {
                return _requestID;
            }
            // Writable, so callers can replace the value SetInfo derived.
            set { _requestID = value; }
        }

        public string Path
        {
            get
            {
                return _path;
            }
        }

        public string OperationResult
        {
            get
            {
                return _operationResult;
            }
        }

        public string Info
        {
            get
            {
                return _info;
            }
        }

        public LogType LogType
        {
            get { return _logType; }
        }

        public DateTime DateTime
        {
            get
            {
                return _dateTime;
            }
        }

        public byte[] Data
        {
            get
            {
                return _data;
            }
            set
            {
                _data = value;
            }
        }

        /// <summary>
        /// Writes nine values, with key spellings such as "Lenght" matching the deserialization
        /// constructor exactly.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Offset", this.Offset);
            info.AddValue("Lenght", this.Lenght);
            info.AddValue("RecordID", this.RecordID);
            info.AddValue("ProcessID", this.ProcessID);
            info.AddValue("ProcessName", this.ProcessName);
            info.AddValue("Path", this.Path);
            info.AddValue("DateTime", this.DateTime);

            info.AddValue("Data", this.Data);
            info.AddValue("TransactionStatus", this.TransactionStatus);
        }
		
        /// <summary>
        /// Twelve pipe-separated fields in fixed order, starting with RecordID and DateTime and
        /// ending with LogType and TransactionStatus; null strings print as empty.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0} | {1} | {2} | {3} | {4} | {5} | {6} | {7} | {8} | {9} | {10} | {11}", RecordID, DateTime, ProcessID, ProcessName, Path, RequestID, Offset, Lenght, OperationResult, Info, LogType, TransactionStatus);
        }
	}
}
