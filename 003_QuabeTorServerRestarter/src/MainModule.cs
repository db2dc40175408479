/*
 * Restarts the Windows service with a fixed name and logs each step to a daily text file. Main
 * stops the service if it is not already stopped and waits up to five minutes for the stop. It
 * then looks up the service's executable path through WMI and polls until that file can be opened
 * exclusively. Finally it starts the service and waits for it to run. Errors are logged and
 * rethrown, and the exit message is written either way.
 */
using System;
using System.IO;
using System.ServiceProcess;

namespace QuabeTor.Server.Restarter
{
    internal sealed class MainModule
    {

        /// <summary>
        /// Adds the inner exception's text to the exception text, then logs both after a tab on the
        /// same line as the message.
        /// </summary>
        public static void WriteToLog(string pMessage, Exception pException)
        {
            string lExStr = pException.ToString();
            if (pException.InnerException != null)
            {
                lExStr = string.Format("{0} (InnerException: {1})", lExStr, pException.InnerException);
            }
            WriteToLog(string.Format("{0}{1}{2}", pMessage, "\t", lExStr));
        }

        /// <summary>
        /// Appends one line to the day's log file and creates the Logs folder first if it is
        /// missing.
        /// </summary>
        public static void WriteToLog(string pMessage)
        {
            DirectoryInfo lExeDir = new FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory;
            string lLogDir = string.Empty;
            if (lExeDir.Name == "Tools") // if the executable is in a Tools folder, we're debugging and we want the logs outside of the folder
            {
                lLogDir = System.IO.Path.Combine(lExeDir.Parent.FullName, "Logs");
            }
            else
            {
                lLogDir = System.IO.Path.Combine(lExeDir.FullName, "Logs");
            }
            if (!Directory.Exists(lLogDir))
            {
                Directory.CreateDirectory(lLogDir);
            }
            // The file name uses only the local date, so all runs on one day share a file and a
            // new file starts at midnight.
            string lLogFilePath = System.IO.Path.Combine(lLogDir, string.Format("Restarter-{0}.txt", System.DateTime.Now.ToString("yyyy-MM-dd")));
            // Newlines are replaced so that a multi-line message, such as an exception stack
            // trace, stays on a single log line.
            string lFormattedMesaage = pMessage.Replace(Environment.NewLine, ", ");
            // Each line reads as timestamp, tab, Restarter, tab, message, for example "2000-01-01
            // 12:00:00.000\tRestarter\tEntering Restarter".
            File.AppendAllText(lLogFilePath, string.Format("{0}{1}Restarter{2}{3}{4}", System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), "\t", "\t", lFormattedMesaage, Environment.NewLine));
        }

        [System.STAThread]
        public static void Main()
        {
            try
            {
                System.ServiceProcess.ServiceController lSvcController = null;
                WriteToLog("Entering Restarter");
                lSvcController = new System.ServiceProcess.ServiceController("Mail & Deploy");
                // Refresh makes sure the Status and CanStop values logged next are current.
                lSvcController.Refresh();
                WriteToLog(string.Format("Service: Status={0},CanStop={1}", lSvcController.Status, lSvcController.CanStop));
                if (lSvcController.Status != System.ServiceProcess.ServiceControllerStatus.Stopped)
                {
                    lSvcController.Stop();
                    WriteToLog("Service stopped, waiting for status to update");
                    // WaitForStatus throws a timeout exception if the service is not stopped
                    // within five minutes, which sends control to the catch block.
                    lSvcController.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(5));
                    WriteToLog("Service status stopped");
                }
                // Waiting until the binary can be locked gives the stopped process time to release
                // its executable before a restart is tried.
                WaitForFile(GetServiceBinaryPath());
                WriteToLog("Starting service");
                lSvcController.Start();
                WriteToLog("Service started, waiting for status update");
                // This call has no timeout, so the restarter waits for as long as the service
                // takes to reach Running.
                lSvcController.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running);
                WriteToLog("Service status running");
            }
            catch (Exception lEx)
            {
                WriteToLog("Error", lEx);
                // The bare rethrow keeps the original stack trace, so the process still fails with
                // the real error after it has been logged.
                throw;
            }
            finally
            {
                WriteToLog("Exiting Restarter");
            }
        }

        /// <summary>
        /// Retries without any delay until the file exists and can be opened for read and write
        /// with no sharing. It returns only when both conditions hold.
        /// </summary>
        private static bool WaitForFile(string pFilePath)
        {
            while (true)
            {
                try
                {
                    if (!System.IO.File.Exists(pFilePath)) throw new Exception();
                    // The handle is closed at once because only the success of the exclusive open
                    // matters.
                    using (FileStream lFile = System.IO.File.Open(pFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
                    return true;
                }
                catch (Exception)
                {
                    continue;
                }
            }
        }

        /// <summary>
        /// Reads the PathName of the first WMI service entry that matches and returns null when no
        /// entry matches.
        /// </summary>
        private static string GetServiceBinaryPath()
        {
            string lBinaryPath = string.Empty;
            System.Management.WqlObjectQuery lWmiQuery = new System.Management.WqlObjectQuery("SELECT * FROM Win32_Service WHERE Name = 'Mail & Deploy'");
            System.Management.ManagementObjectSearcher lWmiSearcher = new System.Management.ManagementObjectSearcher(lWmiQuery);
            System.Management.ManagementObjectCollection lWmiObjectCollection = lWmiSearcher.Get();
            foreach (System.Management.ManagementObject lWmiObject in lWmiObjectCollection)
            {
                lBinaryPath = lWmiObject.GetPropertyValue("PathName").ToString();
                // PathName is often quoted when it holds spaces; the quotes are stripped here.
                // Text after the closing quote is dropped, so a path like "C:\x\svc.exe" -a yields
                // only the text inside the quotes.
                int lClosingQuote = lBinaryPath.IndexOf('"', 1);
                if (lBinaryPath.StartsWith("\"")) lBinaryPath = lClosingQuote > 0 ? lBinaryPath.Substring(1, lClosingQuote - 1) : lBinaryPath.Substring(1);
                if (lBinaryPath.EndsWith("\"")) lBinaryPath = lBinaryPath.Substring(0, lBinaryPath.Length - 1);
                return lBinaryPath;
            }
            return null;
        }
    }
}
