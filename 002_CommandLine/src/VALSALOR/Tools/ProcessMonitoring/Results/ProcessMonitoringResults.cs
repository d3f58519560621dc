using System.IO;
using System.Xml.Serialization;

namespace VALSALOR.Tools.ProcessMonitoring.Results
{
    public enum ProcessMonitoringEndType
    {
        ProcessNotFound,
        ProcessExited,
        ProcessKilled,
        ProcessKillingSimulated,
        MonitoringCanceled
    }

    /// <summary>
    /// How a monitoring run ended and, when the process was killed, why.
    /// </summary>
    public class ProcessMonitoringResults
    {
        public ProcessMonitoringEndType EndType;
        /// <summary>
        /// The friendly name and conditions of the condition that ended the monitoring, or the user.
        /// </summary>
        public string TerminateReason = string.Empty;

        public void ToFile(string path)
        {
            using (var stream = File.Create(path))
            {
                new XmlSerializer(typeof(ProcessMonitoringResults)).Serialize(stream, this);
            }
        }
    }
}
