/*
 * Exposes one service's stored settings as an object that can be used across domains. Reads go
 * straight to the wrapped ServiceConfig. Each settable option writes into that object, calls
 * Config.Save, and then raises its own change event. The wrapped instance comes from the
 * Config.Instance.Services entry looked up in ServiceControl.GetServiceConfig, so writes go to
 * that entry before any handler runs. FailureCounter and FailureDay are written and saved with no
 * equality check and no event, and outside callers can change the counter only through
 * UpdateFailureCounter.
 */
using GaldaTix.MarketService.Remoting;
using System;

namespace GaldaTix.MarketService.Services {
    internal sealed class ServiceConfigProxy : MarshalByRefObject, IServiceConfig {
        /// <summary>
        /// All getters and setters read or write through this one instance. The proxy keeps no copy
        /// of its own.
        /// </summary>
        private readonly ServiceConfig serviceConfig;

        public ServiceConfigProxy(ServiceConfig serviceConfig) {
            this.serviceConfig = serviceConfig;
        }

        public event EventHandler<EventArgs> StartTypeChanged;

        public event EventHandler<EventArgs> FirstFailureActionChanged;

        public event EventHandler<EventArgs> SecondFailureActionChanged;

        public event EventHandler<EventArgs> NextFailureActionChanged;

        public event EventHandler<EventArgs> RestartDelayChanged;

        public event EventHandler<EventArgs> ResetFailureCounterDelayChanged;

        public ServiceStartType StartType {
            get {
                return this.serviceConfig.StartType;
            }

            set {
                // An unchanged value returns early, so assigning the same start type neither saves
                // nor raises StartTypeChanged. Every setter that raises an event below has the
                // same guard.
                if (this.serviceConfig.StartType == value) {
                    return;
                }

                this.serviceConfig.StartType = value;
                // The save comes before the event, so a handler that reads the configuration finds
                // the new value already stored.
                Config.Save();
                this.OnStartTypeChanged();
            }
        }

        public ServiceFailureAction FirstFailureAction {
            get {
                return this.serviceConfig.FirstFailureAction;
            }

            set {
                if (this.serviceConfig.FirstFailureAction == value) {
                    return;
                }

                this.serviceConfig.FirstFailureAction = value;
                Config.Save();
                this.OnFirstFailureActionChanged();
            }
        }

        public ServiceFailureAction SecondFailureAction {
            get {
                return this.serviceConfig.SecondFailureAction;
            }

            set {
                if (this.serviceConfig.SecondFailureAction == value) {
                    return;
                }

                this.serviceConfig.SecondFailureAction = value;
                Config.Save();
                this.OnSecondFailureActionChanged();
            }
        }

        public ServiceFailureAction NextFailureAction {
            get {
                return this.serviceConfig.NextFailureAction;
            }

            set {
                if (this.serviceConfig.NextFailureAction == value) {
                    return;
                }

                this.serviceConfig.NextFailureAction = value;
                Config.Save();
                this.OnNextFailureActionChanged();
            }
        }

        public int ResetFailureCounterDelay {
            get {
                return this.serviceConfig.ResetFailureCounterDelay;
            }

            set {
                if (this.serviceConfig.ResetFailureCounterDelay == value) {
                    return;
                }

                this.serviceConfig.ResetFailureCounterDelay = value;
                Config.Save();
                this.OnResetFailureCounterDelayChanged();
            }
        }

        public int RestartDelay {
            get {
                return this.serviceConfig.RestartDelay;
            }

            set {
                if (this.serviceConfig.RestartDelay == value) {
                    return;
                }

                this.serviceConfig.RestartDelay = value;
                Config.Save();
                this.OnRestartDelayChanged();
            }
        }

        public int FailureCounter {
            get {
                return this.serviceConfig.FailureCounter;
            }

            // The setter is private, so outside callers must use UpdateFailureCounter. It has no
            // equality check, so every assignment calls Config.Save.
            private set {
                this.serviceConfig.FailureCounter = value;
                Config.Save();
            }
        }

        public DateTime FailureDay {
            get {
                return this.serviceConfig.FailureDay;
            }

            // Unlike the option setters, this saves even when the day is unchanged and raises no
            // event.
            set {
                this.serviceConfig.FailureDay = value;
                Config.Save();
            }
        }

        /// <summary>
        /// Lets remote callers set the otherwise private counter. The returned value is read back
        /// from the wrapped config after the save.
        /// </summary>
        public int UpdateFailureCounter(int value) {
            this.FailureCounter = value;
            return this.FailureCounter;
        }

        public bool CanDebugBreak {
            get {
                return this.serviceConfig.CanDebugBreak;
            }
        }

        public bool IsAdvancedLogging {
            get {
                return this.serviceConfig.IsAdvancedLogging;
            }
        }

        /// <summary>
        /// Returning null gives this remoted object an unlimited lease, so its proxy stays usable
        /// while the host keeps it.
        /// </summary>
        public override object InitializeLifetimeService() {
            return null;
        }

        private void OnStartTypeChanged() {
            // The delegate is copied to a local before the null check, so an unsubscribe on
            // another thread cannot null the field between the check and the call. Every On...
            // method below uses this pattern.
            EventHandler<EventArgs> handler = this.StartTypeChanged;
            if (handler != null) {
                handler(this, EventArgs.Empty);
            }
        }

        private void OnFirstFailureActionChanged() {
            EventHandler<EventArgs> handler = this.FirstFailureActionChanged;
            if (handler != null) {
                handler(this, EventArgs.Empty);
            }
        }

        private void OnSecondFailureActionChanged() {
            EventHandler<EventArgs> handler = this.SecondFailureActionChanged;
            if (handler != null) {
                handler(this, EventArgs.Empty);
            }
        }

        private void OnNextFailureActionChanged() {
            EventHandler<EventArgs> handler = this.NextFailureActionChanged;
            if (handler != null) {
                handler(this, EventArgs.Empty);
            }
        }

        private void OnRestartDelayChanged() {
            EventHandler<EventArgs> handler = this.RestartDelayChanged;
            if (handler != null) {
                handler(this, EventArgs.Empty);
            }
        }

        private void OnResetFailureCounterDelayChanged() {
            EventHandler<EventArgs> handler = this.ResetFailureCounterDelayChanged;
            if (handler != null) {
                handler(this, EventArgs.Empty);
            }
        }
    }
}
