// Stand-in for Microsoft Point of Service for .NET (the POS device SDK, not served by a registry).
// Devices are not rebuilt: only the members WinSocket calls, and no device is ever attached.
using System;
using System.Collections;

namespace Microsoft.PointOfService
{
    public static class DeviceType
    {
        public const string Scanner = "Scanner";
        public const string Scale = "Scale";
    }

    public class DeviceInfo
    {
        public string ServiceObjectName { get; set; }
    }

    public class DeviceCollection : ReadOnlyCollectionBase
    {
    }

    public class PosExplorer
    {
        /// <summary>No device is attached: the list is always empty.</summary>
        public DeviceCollection GetDevices(string type)
        {
            return new DeviceCollection();
        }

        /// <summary>No device is attached: there is no default device of any type.</summary>
        public DeviceInfo GetDevice(string type)
        {
            return null;
        }

        public PosCommon CreateInstance(DeviceInfo device)
        {
            throw new PosControlException("No hay dispositivo conectado: " + device?.ServiceObjectName);
        }
    }

    public class PosControlException : Exception
    {
        public PosControlException(string message) : base(message) { }
    }

    public abstract class PosCommon
    {
        public abstract bool Claimed { get; }
        public abstract bool DeviceEnabled { get; set; }
        public abstract void Open();
        public abstract void Claim(int timeout);
    }

    public enum BarCodeSymbology { Unknown }

    public class DataEventArgs : EventArgs
    {
    }

    public delegate void DataEventHandler(object sender, DataEventArgs e);

    public abstract class Scanner : PosCommon
    {
        public abstract event DataEventHandler DataEvent;
        public abstract bool DecodeData { get; set; }
        public abstract bool DataEventEnabled { get; set; }
        public abstract byte[] ScanData { get; }
        public abstract byte[] ScanDataLabel { get; }
        public abstract BarCodeSymbology ScanDataType { get; }
    }

    public abstract class Scale : PosCommon
    {
        public abstract decimal ReadWeight(int timeout);
    }
}
