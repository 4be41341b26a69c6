// Stand-in for the DigitalPersona U.are.U fingerprint reader SDK (DPUruNet, not served by a
// registry). Devices are not rebuilt: only the members WinSocket calls. One reader is attached: a
// finger is on it while the template file that the setting ArchivoHuellaLector names exists, and
// its capture is that file's bytes. Two templates are the same finger when their bytes are equal.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Threading;

namespace DPUruNet
{
    public static class Constants
    {
        public enum ResultCode { DP_SUCCESS, DP_DEVICE_FAILURE, DP_INVALID_DEVICE, DP_INVALID_PARAMETER }
        public enum CapturePriority { DP_PRIORITY_COOPERATIVE, DP_PRIORITY_EXCLUSIVE }
        public enum CaptureProcessing { DP_IMG_PROC_DEFAULT }
        public enum ReaderStatuses { DP_STATUS_READY, DP_STATUS_BUSY, DP_STATUS_NEED_CALIBRATION, DP_STATUS_FAILURE }

        public static class Formats
        {
            public enum Fid { ANSI }
            public enum Fmd { ANSI }
        }
    }

    public class Fid
    {
        public Fid(byte[] bytes) { Bytes = bytes; }
        public byte[] Bytes { get; }
    }

    public class Fmd
    {
        public Fmd(byte[] bytes, Constants.Formats.Fmd format) { Bytes = bytes; Format = format; }
        public byte[] Bytes { get; }
        public Constants.Formats.Fmd Format { get; }
    }

    public class DataResult<T>
    {
        public T Data { get; set; }
        public Constants.ResultCode ResultCode { get; set; }
    }

    public class CaptureResult
    {
        public Fid Data { get; set; }
    }

    public class CompareResult
    {
        public Constants.ResultCode ResultCode { get; set; }
        public int Score { get; set; }
    }

    public class ReaderStatus
    {
        public Constants.ReaderStatuses Status { get; set; }
    }

    public class Capabilities
    {
        public int[] Resolutions { get; set; } = new int[0];
    }

    /// <summary>The attached reader.</summary>
    public class Reader : IDisposable
    {
        public delegate void CaptureCallback(CaptureResult result);
        public event CaptureCallback On_Captured;
        private volatile bool capturando;

        internal Reader() { }

        public Capabilities Capabilities { get; } = new Capabilities { Resolutions = new[] { 500 } };
        public ReaderStatus Status { get; } = new ReaderStatus { Status = Constants.ReaderStatuses.DP_STATUS_READY };
        public Constants.ResultCode Open(Constants.CapturePriority priority) { return Constants.ResultCode.DP_SUCCESS; }
        public Constants.ResultCode Calibrate() { return Constants.ResultCode.DP_SUCCESS; }
        public Constants.ResultCode GetStatus() { return Constants.ResultCode.DP_SUCCESS; }

        /// <summary>Waits, until cancelled, for a finger (the template file) and then raises On_Captured with it.</summary>
        public Constants.ResultCode CaptureAsync(Constants.Formats.Fid format, Constants.CaptureProcessing processing, int resolution)
        {
            string archivo = ConfigurationManager.AppSettings["ArchivoHuellaLector"];
            capturando = true;
            new Thread(() =>
            {
                while (capturando && !File.Exists(archivo)) Thread.Sleep(100);
                if (capturando && On_Captured != null) On_Captured(new CaptureResult { Data = new Fid(File.ReadAllBytes(archivo)) });
            }) { IsBackground = true }.Start();
            return Constants.ResultCode.DP_SUCCESS;
        }

        public Constants.ResultCode CancelCapture() { capturando = false; return Constants.ResultCode.DP_SUCCESS; }
        public Constants.ResultCode Reset() { return Constants.ResultCode.DP_SUCCESS; }
        public void Dispose() { capturando = false; }
    }

    public class ReaderCollection : List<Reader>
    {
        /// <summary>The one attached reader.</summary>
        public static ReaderCollection GetReaders() { return new ReaderCollection { new Reader() }; }
    }

    public static class Importer
    {
        /// <summary>Wraps a stored template; no device is needed for it.</summary>
        public static DataResult<Fmd> ImportFmd(byte[] bytes, Constants.Formats.Fmd from, Constants.Formats.Fmd to)
        {
            return new DataResult<Fmd> { Data = new Fmd(bytes, to), ResultCode = Constants.ResultCode.DP_SUCCESS };
        }
    }

    public static class FeatureExtraction
    {
        /// <summary>The capture already is the finger's template.</summary>
        public static DataResult<Fmd> CreateFmdFromFid(Fid fid, Constants.Formats.Fmd format)
        {
            return new DataResult<Fmd> { Data = new Fmd(fid.Bytes, format), ResultCode = Constants.ResultCode.DP_SUCCESS };
        }
    }

    public static class Comparison
    {
        /// <summary>The score is the dissimilarity: 0 for the same finger, int.MaxValue for another.</summary>
        public static CompareResult Compare(Fmd first, int firstView, Fmd second, int secondView)
        {
            return new CompareResult { ResultCode = Constants.ResultCode.DP_SUCCESS, Score = first.Bytes.SequenceEqual(second.Bytes) ? 0 : int.MaxValue };
        }
    }
}
