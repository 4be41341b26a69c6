// Stand-in for Microsoft Point of Service for .NET (the POS device SDK, not served by a registry).
// Devices are not rebuilt: only the members WinSocket calls. One scale is attached and no scanner:
// the weight on the scale is the number in the file that the setting ArchivoPesoBascula names.
using System;
using System.Collections;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Threading;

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
        public string Type { get; set; }
    }

    public class DeviceCollection : ReadOnlyCollectionBase
    {
        public DeviceCollection(params DeviceInfo[] devices) { InnerList.AddRange(devices); }
    }

    public class PosExplorer
    {
        private static readonly DeviceInfo bascula = new DeviceInfo { ServiceObjectName = "Bascula", Type = DeviceType.Scale };

        /// <summary>The attached devices of that type: the scale alone.</summary>
        public DeviceCollection GetDevices(string type)
        {
            return type == DeviceType.Scale ? new DeviceCollection(bascula) : new DeviceCollection();
        }

        /// <summary>The default device of that type, or null when none is attached.</summary>
        public DeviceInfo GetDevice(string type)
        {
            return type == DeviceType.Scale ? bascula : null;
        }

        public PosCommon CreateInstance(DeviceInfo device)
        {
            if (device?.Type == DeviceType.Scale) return new BasculaArchivo();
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

    /// <summary>The attached scale: ReadWeight waits up to timeout ms for the weight file.</summary>
    internal class BasculaArchivo : Scale
    {
        private bool claimed;
        public override bool Claimed { get { return claimed; } }
        public override bool DeviceEnabled { get; set; }
        public override void Open() { }
        public override void Claim(int timeout) { claimed = true; }

        public override decimal ReadWeight(int timeout)
        {
            string archivo = ConfigurationManager.AppSettings["ArchivoPesoBascula"];
            DateTime limite = DateTime.Now.AddMilliseconds(timeout);
            while (!File.Exists(archivo))
            {
                if (DateTime.Now >= limite) throw new PosControlException("Tiempo de espera agotado: no hay peso en la bascula");
                Thread.Sleep(50);
            }
            return decimal.Parse(File.ReadAllText(archivo).Trim(), CultureInfo.InvariantCulture);
        }
    }
}
