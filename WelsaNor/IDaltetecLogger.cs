/*
 * Declares a debug logging call that takes an event log entry type and a message.
 */
using System.Diagnostics;

namespace WelsaNor {
    public interface IDaltetecLogger {
        void DebugLog(EventLogEntryType entryType, string message);
    }
}
