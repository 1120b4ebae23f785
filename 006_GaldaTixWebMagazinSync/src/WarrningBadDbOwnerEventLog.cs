/*
 * Reports that a market database's owner is not the user 'service'. Every report goes to the
 * service log, but the Windows event log entry is throttled per base to at most one every two
 * minutes. A lazily created single instance keeps the last event-log time per lowercased base
 * name, and all access to it happens under one static lock.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using GaldaTix.Utils;
using GaldaTix.Utils.Net;
using GaldaTix.Utils.Security;

namespace GaldaTix.WebMagazinSync 
{
	public sealed class WarrningBadDbOwnerEventLog
	{
		private static readonly TimeSpan ReportInterval = TimeSpan.FromMinutes(2);
        private static WarrningBadDbOwnerEventLog instance;
        private static readonly object SyncInstance = new object();
	    private readonly Dictionary<string, DateTime> lastBaseReportTime = new Dictionary<string, DateTime>();
        
        private WarrningBadDbOwnerEventLog()
        {}
        
        private static WarrningBadDbOwnerEventLog Instance
        {
            get {return instance ?? (instance = new WarrningBadDbOwnerEventLog());}
        }

        public static void Report(string baseName)
        {
            if (string.IsNullOrEmpty(baseName))
                throw new ArgumentNullException("baseName");
            lock (SyncInstance)
            {
                // Lowercasing makes 'Shop' and 'shop' share one throttle entry.
                Instance.ReportCore(baseName.ToLower());
            }
        }
        
        private void ReportCore(string baseName)
        {
            DateTime now = DateTime.UtcNow;
            DateTime lastReportTime;
            string message = string.Format("Внимание! Возможно база '{0}' была не правильно подключена MS SQL серверу.\nВладелец базы не пользователь '{1}'", 
                baseName, "service");
            
            Service.Log.WriteLine(message);
            
            // Example: after an event-log write at t=0, a report at t=90s goes only to the service
            // log, since 90s is under two minutes. A report at t=125s writes again and resets the
            // time, because the time is stored only when the event log is written.
            if (lastBaseReportTime.TryGetValue(baseName, out lastReportTime) &&
                now - lastReportTime < ReportInterval)
                return;
            
            ServiceEventLog.Error(message);
            
            lastBaseReportTime[baseName] = now;
        }
        
	}
}
