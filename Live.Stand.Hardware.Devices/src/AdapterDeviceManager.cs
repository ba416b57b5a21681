/*
 * Watches for a USB adapter that matches one vendor and product filter, using Device.Net's
 * DeviceListener, and re-raises its connect and disconnect notifications as this class's own
 * events. StartListeningForDevices builds a fresh listener, hooks the two private handlers and
 * starts polling. StopListeningForDevices unhooks and stops that listener but keeps it, and
 * Dispose releases it.
 */
using Device.Net;

using System;
using System.Collections.Generic;

namespace Live.Stand.Hardware.Devices {
    public class AdapterDeviceManager : IDisposable {
        #region Fields
        /// <summary>
        /// Only USB devices matching both IDs below are reported, and every listener this instance
        /// creates shares this list.
        /// </summary>
        private readonly List<FilterDeviceDefinition> deviceDefinitions = new List<FilterDeviceDefinition>
        {
            new FilterDeviceDefinition
            {
                DeviceType=Device.Net.DeviceType.Usb,
                VendorId=9736u,
                ProductId=2u
            }
        };
        #endregion

        #region Public Properties
        public DeviceListener DeviceListener {
            get;
            private set;
        }
        #endregion

        #region Public Methods
        public void Dispose()
        {
            DeviceListener?.Dispose();
        }
        #endregion

        #region Events
        public event EventHandler AdapterDeviceInitialized;
        public event EventHandler AdapterDeviceDisconnected;
        #endregion

        #region Event Handlers
        /// <summary>
        /// The sender becomes this manager, and the listener's DeviceEventArgs reaches subscribers
        /// as the handler's EventArgs.
        /// </summary>
        private void DeviceInitialized(object sender, DeviceEventArgs args) {
            AdapterDeviceInitialized?.Invoke(this, args);
        }

        private void DeviceDisconnected(object sender, DeviceEventArgs args) {
            AdapterDeviceDisconnected?.Invoke(this, args);
        }
        #endregion

        #region Public Methods
        public void StartListeningForDevices() {
            // The 3000 passed here is the poll interval in milliseconds, so a plug or unplug can
            // take up to about three seconds to be reported. An earlier listener is released first.
            DeviceListener?.Dispose();
            DeviceListener = new DeviceListener(deviceDefinitions, 3000);
            DeviceListener.DeviceDisconnected += DeviceDisconnected;
            DeviceListener.DeviceInitialized += DeviceInitialized;
            DeviceListener.Start();
        }

        public void StopListeningForDevices() {
            // Does nothing when listening was never started.
            if (DeviceListener == null) return;

            // Once the handlers are detached, this manager forwards no more events. DeviceListener
            // stays assigned, so Dispose or the next start still disposes it.
            DeviceListener.DeviceDisconnected -= DeviceDisconnected;
            DeviceListener.DeviceInitialized -= DeviceInitialized;
            DeviceListener.Stop();
        }
        #endregion
    }
}
