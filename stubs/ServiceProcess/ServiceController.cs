// Stand-in for Windows' service control manager, as System.ServiceProcess sees it. Mono's own
// ServiceController throws NotImplementedException on Linux. Each installed service is one file
// in the store folder (SERVICE_STORE, default /var/lib/service-store), named after the service,
// with lines Key=Value: Status, StartType, BinPath, Description. sc.exe and the native advapi32
// stand-in in stubs/ work on the same files.
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1, StartPending = 2, StopPending = 3, Running = 4,
        ContinuePending = 5, PausePending = 6, Paused = 7
    }

    public class TimeoutException : SystemException
    {
        public TimeoutException(string message) : base(message) { }
    }

    public class ServiceController : Component
    {
        public static string Store
        {
            get { return Environment.GetEnvironmentVariable("SERVICE_STORE") ?? "/var/lib/service-store"; }
        }

        public ServiceController() { }

        public ServiceController(string name)
        {
            ServiceName = name;
        }

        public string ServiceName { get; set; }

        private string FilePath
        {
            get { return Path.Combine(Store, ServiceName); }
        }

        private Dictionary<string, string> Read()
        {
            if (!File.Exists(FilePath))
            {
                throw new InvalidOperationException("Service " + ServiceName + " was not found on computer '.'.");
            }
            return File.ReadAllLines(FilePath).Select(l => l.Split(new[] { '=' }, 2))
                .Where(p => p.Length == 2).ToDictionary(p => p[0], p => p[1]);
        }

        private void SetStatus(ServiceControllerStatus status)
        {
            Dictionary<string, string> values = Read();
            values["Status"] = status.ToString();
            File.WriteAllLines(FilePath, values.Select(p => p.Key + "=" + p.Value));
        }

        public ServiceControllerStatus Status
        {
            get { return (ServiceControllerStatus)Enum.Parse(typeof(ServiceControllerStatus), Read()["Status"]); }
        }

        public bool CanStop
        {
            // Here CanStop is just Status being Running; the real ServiceController reports
            // whether the service accepts a stop request.
            get { return Status == ServiceControllerStatus.Running; }
        }

        public void Start()
        {
            if (Status != ServiceControllerStatus.Stopped)
            {
                throw new InvalidOperationException("Cannot start service " + ServiceName + ": it is not stopped.");
            }
            // Goes straight to Running; with the real service control manager, Start returns while
            // the service may still be StartPending.
            SetStatus(ServiceControllerStatus.Running);
        }

        public void Stop()
        {
            if (!CanStop)
            {
                throw new InvalidOperationException("Cannot stop service " + ServiceName + ": it is not running.");
            }
            SetStatus(ServiceControllerStatus.Stopped);
        }

        // Status is read from the store each time, so there is nothing cached to refresh.
        public void Refresh() { }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            DateTime end = DateTime.Now + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.Now >= end)
                {
                    throw new TimeoutException("Time out has expired and the operation has not been completed.");
                }
                Thread.Sleep(250);
            }
        }

        public static ServiceController[] GetServices()
        {
            if (!Directory.Exists(Store))
            {
                return new ServiceController[0];
            }
            return Directory.GetFiles(Store).Select(f => new ServiceController(Path.GetFileName(f))).ToArray();
        }
    }
}
