/*
 * Wraps a LogRecord copied by its copy constructor, so later reassignments of the caller's record
 * fields leave this argument unchanged.
 */
namespace TORBELIO.FSMonitoring.Service
{
    public class LogReaderArgument
    {
        public LogRecord Record
        {
            get
            {
                return record;
            }
        }

        private readonly LogRecord record;

        public LogReaderArgument(LogRecord record)
        {
            this.record = new LogRecord(record);
        }
    }
}
