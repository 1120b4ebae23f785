/*
 * Watches a folder for writes to .dll files and, once a file has gone ten seconds without another
 * write, passes its path to ServiceManager.AddService. The watcher callback records a due time per
 * path and points a one-shot timer at the nearest one. The timer callback collects due paths,
 * re-arms for the rest and installs outside the lock. A separate thread switches watcher events on
 * and off when Enabled changes. Stop tears everything down in an order that lets late callbacks
 * find a null timer and return.
 */
#region Using directives
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
#endregion

namespace GaldaTix.MarketService.Services
{
    /// <summary>
    /// Watches the services folder and installs changed service DLLs after a delay.
    /// </summary>
    sealed class ServiceAutoInstall : IDisposable
    {
        #region Public instance constructor
        public ServiceAutoInstall(ServiceManager serviceManager, string watchPath, bool enabled)
        {
            this.serviceManager = serviceManager;
            // Created disarmed; it is armed only by the change handler.
            readyServiceInstallTimer = new Timer(ReadyServiceInstallHandler, null, Timeout.Infinite, Timeout.Infinite);
            // Only LastWrite changes are reported, so creates, renames and deletes that do not
            // also write are ignored.
            fileWatcher = new FileSystemWatcher(watchPath, "*.dll") { NotifyFilter = NotifyFilters.LastWrite };
            fileWatcher.Changed += ServiceFolderContentChanged;
            this.enabled = enabled;
            watchThread = new Thread(WatchThread);
            watchThread.Name = "MarketService.WatchThread";
            watchThread.Start();
        }
        #endregion

        #region Public instance properties
        public bool Enabled
        {
            get
            {
                return enabled;
            }
            set
            {
                // Only a real change signals the watch thread; the auto-reset event wakes it once
                // per signal.
                if (value == enabled)
                    return;
                enabled = value;
                settingsChangedEvent.Set();
            }
        }
        #endregion

        #region Public instance method
        public void Stop()
        {
            // A second Stop, or one after the thread ended, returns without touching already
            // released members.
            if (watchThread == null || !watchThread.IsAlive)
                return;
            stopWatchThreadEvent.Set();
            watchThread.Join();
            watchThread = null;
            fileWatcher.Changed -= ServiceFolderContentChanged;
            fileWatcher.Dispose();
            fileWatcher = null;
            // The timer is disposed and nulled under the same lock as both callbacks, so any
            // callback still running sees null and returns.
            lock (syncFiles)
            {
                readyServiceInstallTimer.Dispose();
                readyServiceInstallTimer = null;
            }
            stopWatchThreadEvent.Close();
            settingsChangedEvent.Close();
            stopWatchThreadEvent = null;
            settingsChangedEvent = null;
            filesMap.Clear();
            filesMap = null;
            serviceManager = null;
        }

        private void WatchThread()
        {
            // This local copy tracks what was last applied to the watcher, so the final switch-off
            // runs only if events are on.
            bool enabled = this.enabled;
            if (enabled)
                fileWatcher.EnableRaisingEvents = true;

            while (true)
            {
                int waitResult = WaitHandle.WaitAny(new WaitHandle[] { stopWatchThreadEvent, settingsChangedEvent });
                if (waitResult == 0) // Close
                    break;
                if (waitResult == 1) // Settings is changed
                {
                    enabled = this.enabled;
                    fileWatcher.EnableRaisingEvents = enabled;
                }
            }
            if (enabled)
                fileWatcher.EnableRaisingEvents = false;
        }

        private void ServiceFolderContentChanged(object sender, FileSystemEventArgs e)
        {
            lock (syncFiles)
            {
                if (readyServiceInstallTimer == null)
                    return;
                // A repeated write resets the wait. Example: writes at 0 s and 4 s leave one entry
                // due at 14 s, so the file is installed once.
                if (filesMap.ContainsKey(e.FullPath))
                    filesMap.Remove(e.FullPath);
                FileInfo info = new FileInfo(e.FullPath, DateTime.UtcNow + InstallDelay);
                filesMap[info.FilePath] = info;
                DateTime now = DateTime.UtcNow;
                TimeSpan nearestTime = TimeSpan.MaxValue;
                foreach (KeyValuePair<string, FileInfo> val in filesMap)
                {
                    if (val.Value.InstallTime <= now)
                    {
                        // Any already-due entry means the timer should fire at once.
                        nearestTime = TimeSpan.Zero;
                        break;
                    }
                    TimeSpan span = val.Value.InstallTime - now;
                    if (span < nearestTime)
                        nearestTime = span;
                }
                // A period of -1 ms makes the timer one-shot; each callback re-arms it as needed.
                readyServiceInstallTimer.Change(nearestTime, TimeSpan.FromMilliseconds(-1));
            }
        }

        private void ReadyServiceInstallHandler(object state)
        {
            List<string> readyList = new List<string>();
            ServiceManager manager;
            lock (syncFiles)
            {
                if (readyServiceInstallTimer == null)
                    return;
                manager = serviceManager;
                DateTime now = DateTime.UtcNow;
                TimeSpan nearestTime = TimeSpan.MaxValue;
                // Iterates over a copy because due entries are removed from filesMap inside the
                // loop.
                foreach (KeyValuePair<string, FileInfo> val in new Dictionary<string, FileInfo>(filesMap))
                {
                    if (val.Value.InstallTime <= now)
                    {
                        readyList.Add(val.Value.FilePath);
                        filesMap.Remove(val.Value.FilePath);
                    }
                    else
                    {
                        TimeSpan span = val.Value.InstallTime - now;
                        if (span < nearestTime)
                            nearestTime = span;
                    }
                }
                // With nothing left pending, the timer stays disarmed until the next change.
                if (filesMap.Count != 0)
                    readyServiceInstallTimer.Change(nearestTime, TimeSpan.FromMilliseconds(-1));
            }
            // AddService runs outside the lock so slow installs do not block new change events.
            // The manager was captured inside the lock because Stop clears the field.
            foreach (string serviceDllPath in readyList)
                manager.AddService(serviceDllPath);
        }

        #endregion

        #region IDisposable members
        public void Dispose()
        {
           Stop();
        }
        #endregion

        #region Private nested class
        sealed class FileInfo
        {
            public FileInfo(string filePath, DateTime installTime)
            {
                FilePath = filePath;
                InstallTime = installTime;
            }
            public string FilePath { get; private set; }
            public DateTime InstallTime { get; private set; }
        }
        #endregion

        #region Private instance fields
        Thread watchThread;
        ServiceManager serviceManager;
        FileSystemWatcher fileWatcher;
        ManualResetEvent stopWatchThreadEvent = new ManualResetEvent(false);
        AutoResetEvent settingsChangedEvent = new AutoResetEvent(false);
        bool enabled;
        Dictionary<string, FileInfo> filesMap = new Dictionary<string, FileInfo>();
        readonly object syncFiles = new object();
        Timer readyServiceInstallTimer;
        /// <summary>
        /// The quiet period a file must pass without further writes before it is installed.
        /// </summary>
        static readonly TimeSpan InstallDelay = new TimeSpan(0, 0, 10);
        #endregion
    }
}
