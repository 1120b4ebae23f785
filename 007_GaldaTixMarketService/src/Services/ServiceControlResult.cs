/*
 * Represents the outcome of a service call as one of three kinds: success, timeout, or a captured
 * exception, and is passed across domains by reference. Two shared instances cover success and
 * timeout, and failures are built from an exception. Equality compares the kind rather than the
 * reference, which lets ServiceControl check any result against Success with !=.
 */
using GaldaTix.MarketService.Remoting;
using System;

namespace GaldaTix.MarketService.Services {
    internal sealed class ServiceControlResult : MarshalByRefObject, IServiceResult {
        public static readonly ServiceControlResult Success = new ServiceControlResult(false);
        public static readonly ServiceControlResult Timeout = new ServiceControlResult(true);

        /// <summary>
        /// Builds a failure result, with IsSuccess and IsTimeout both false.
        /// </summary>
        public ServiceControlResult(Exception exception) {
            this.IsSuccess = false;
            this.IsTimeout = false;
            this.Exception = exception;
        }

        private ServiceControlResult(bool timeout) {
            this.IsSuccess = !timeout;
            this.IsTimeout = timeout;
            this.Exception = null;
        }

        public Exception Exception {
            get ;
            private set ;
        }

        public bool IsSuccess {
            get ;
            private set ;
        }

        public bool IsTimeout {
            get ;
            private set ;
        }

        public static bool operator ==(ServiceControlResult left, ServiceControlResult right) {
            return left.Equals(right);
        }

        public static bool operator !=(ServiceControlResult left, ServiceControlResult right) {
            return !(left == right);
        }

        public override object InitializeLifetimeService() {
            return null;
        }

        public override bool Equals(object obj) {
            if (obj == null) {
                return false;
            }

            ServiceControlResult rhs = obj as ServiceControlResult;
            if (ReferenceEquals(rhs, null)) {
                return false;
            }

            // Any two successes are equal. Two non-success results without exceptions match on
            // IsTimeout, so Timeout equals Timeout but not Success. Otherwise both exceptions must
            // exist and be equal.
            if (this.IsSuccess && rhs.IsSuccess) {
                return true;
            }

            if (this.Exception == null && rhs.Exception == null) {
                return this.IsTimeout == rhs.IsTimeout;
            }

            return (this.Exception != null && rhs.Exception != null && this.Exception.Equals(rhs.Exception));
        }

        public override int GetHashCode() {
            if (this.IsSuccess == true) {
                return 0;
            }

            if (this.IsTimeout == true) {
                return 268435456;
            }

            int hash_code = this.Exception.GetHashCode();
            // An exception hash of 0 would match the Success hash, so such values are remapped.
            // For example, 0 becomes (0 >> 2) | 620756992 = 620756992.
            if (hash_code == 0 || hash_code == 16777216) {
                hash_code = (hash_code >> 2) | 620756992;
            }

            return hash_code;
        }

        public override string ToString() {
            if (this.IsSuccess == true) {
                return "{Success}";
            }

            if (this.IsTimeout == false) {
                return string.Format("{{Exception:{0}}}", this.Exception.GetType().Name);
            }

            return "{Timeout}";
        }
    }
}
