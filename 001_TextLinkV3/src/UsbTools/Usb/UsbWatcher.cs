/*
 * Raises Changed whenever Windows reports a device arriving or being removed, through a WMI
 * Win32_DeviceChangeEvent query for event types 2 and 3. Watching starts in the constructor and
 * stops on Dispose.
 */
using System;
using System.Management;

namespace UsbTools.Usb {
    class UsbWatcher : IDisposable {
        private ManagementEventWatcher watcher;

        /// <summary>
        /// Event que ocorre quando houver mudança no estado da usb.
        /// </summary>
        public event EventHandler Changed;

        public UsbWatcher() {
            watcher = new ManagementEventWatcher();
            watcher.EventArrived += AttachingDetaching;
            watcher.Query = new WqlEventQuery("SELECT * FROM Win32_DeviceChangeEvent WHERE EventType = 2 OR EventType = 3");
            watcher.Start();
        }

        private void AttachingDetaching(object sender, EventArrivedEventArgs e) {
            // Forwards only events from this instance's own watcher, passing the raw WMI event
            // arguments on.
            if (sender == watcher) {
                Changed?.Invoke(sender, e);
            }
        }

        #region IDisposable Support

        private bool _disposed = false;

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The _disposed flag makes repeat calls return early; the watcher is stopped before it is
        /// disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (_disposed) {
                return;
            }

            watcher?.Stop();
            watcher?.Dispose();

            _disposed = true;
        }

        ~UsbWatcher() {
            // the parameter is not relevant; it's here for style conformance
            Dispose(false);
        }
        #endregion
    }
}
