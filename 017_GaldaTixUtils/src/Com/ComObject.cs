/*
 * Holds one COM object and releases it through Dispose or, if it is never disposed, through the
 * finalizer. An optional close callback receives the object first. Then the runtime wrapper is
 * fully released and the field is cleared, so a repeated Dispose does nothing further.
 */
using System;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils.Com
{
    public class ComObject<T> : IDisposable where T : class
    {
        private T _comObject;

        private ComObjectCloseDelegate<T> _closeDelegate;
        
        public ComObject(T comObject) : this(comObject, null) {}

        public ComObject(T comObject, ComObjectCloseDelegate<T> closeDelegate)
        {
            _comObject = comObject;
            _closeDelegate = closeDelegate;
        }

        ~ComObject()
        {
            Dispose(false);
        }

        public T Value
        {
            get { return _comObject; }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (_closeDelegate != null)
            {
                try
                {
                    _closeDelegate(_comObject);
                }
                catch (Exception)
                {
                }
                // Cleared so the callback runs at most once.
                _closeDelegate = null;
            }

            if (_comObject == null)
            {
                return;
            }

            try
            {
                // Drops the wrapper's reference count to zero, however many times the object was
                // acquired.
                Marshal.FinalReleaseComObject(_comObject);
            }
            catch{}
            finally
            {
                _comObject = null;
            }
        }
    }
}
