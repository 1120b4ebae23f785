/*
 * Calls a callback once a watched file has stopped being written to for a set delay, so a burst of
 * writes produces a single call. A FileSystemWatcher on the file's directory reports last-write
 * changes. Each change to the matching path pushes a shared due time forward and re-arms a
 * one-shot timer. When the timer fires, it either re-arms for the time still left or runs the
 * callback. Change handling, timer firing and Dispose all run under the same lock, and Dispose
 * sets a cancel flag that later timer firings check.
 */
using System;
using System.IO;
using System.Threading;

namespace GaldaTix.Configs {

   public delegate void ConfigChangedCallback(object state);

   public sealed class ConfigChangeWatcher : IDisposable {
      /// <summary>
      /// Default quiet period: writes less than 10 seconds apart lead to one callback, 10 seconds
      /// after the last write.
      /// </summary>
      public static readonly TimeSpan DelegateCallDelay = TimeSpan.FromSeconds(10);


      private bool cancelCall;
      private FileSystemWatcher fileWatcher;
      private readonly object syncCallbackCall = new Object();


      private readonly string fileName;
      private ConfigChangedCallback callback;
      private TimeSpan callDelay;

      private object state;

      public ConfigChangeWatcher(string fileName, ConfigChangedCallback callback)
         : this(fileName, callback, DelegateCallDelay, null) {
      }
      public ConfigChangeWatcher(string fileName, ConfigChangedCallback callback, TimeSpan callDelay, object state) {
         if (string.IsNullOrEmpty(fileName)) {
            throw new ArgumentNullException("fileName");
         }
         if (callback == null) {
            throw new ArgumentNullException("callback");
         }

         // The path is made full so it can be compared exactly with FileSystemEventArgs.FullPath
         // in the change handler.
         this.fileName = Path.GetFullPath(fileName);
         this.callback = callback;
         this.callDelay = callDelay;
         this.state = state;

         // The timer is created disarmed (infinite due time and period), so it fires only after a
         // change re-arms it.
         callbackCallTimer = new Timer(CallbackCallTimerHandler, null, Timeout.Infinite, Timeout.Infinite);

         fileWatcher = new FileSystemWatcher(Path.GetDirectoryName(this.fileName)) { NotifyFilter = NotifyFilters.LastWrite, EnableRaisingEvents = true };
         fileWatcher.Changed += FileWatcherChanged;
      }

      private Timer callbackCallTimer;
      private DateTime dueTime;
      private void FileWatcherChanged(object sender, FileSystemEventArgs e) {
         lock (syncCallbackCall) {
            // The watcher covers the whole directory, so events for other files are ignored; a
            // null timer means Dispose has already run.
            if (callbackCallTimer == null || e.FullPath != fileName) {
               return;
            }
            // Example: writes at t=0s and t=3s with a 10s delay set dueTime to 13s, so only one
            // callback follows.
            dueTime = DateTime.UtcNow + callDelay;
            callbackCallTimer.Change((int)callDelay.TotalMilliseconds, Timeout.Infinite);
         }
      }
      private void CallbackCallTimerHandler(object unusedState) {
         lock (syncCallbackCall) {
            if (cancelCall) {
               return;
            }
            // If a firing was already queued before a later change, the due time has moved on;
            // re-arming for the remainder keeps the callback from firing early. Ceiling keeps 0.4
            // ms from rounding to 0.
            TimeSpan remaining = dueTime - DateTime.UtcNow;
            if (remaining > TimeSpan.Zero) {
               callbackCallTimer.Change((int)Math.Ceiling(remaining.TotalMilliseconds), Timeout.Infinite);
               return;
            }
            callback(state);
         }
      }

      public void Dispose() {
         lock (syncCallbackCall) {
            // A timer handler that gets the lock after this point returns without calling; a
            // second Dispose stops at the null check.
            cancelCall = true;

            if (fileWatcher == null) {
               return;
            }

            fileWatcher.Dispose();
            callbackCallTimer.Dispose();
            fileWatcher = null;
            callbackCallTimer = null;
            callback = null;
            state = null;
         }
      }
   }
}
