// Stand-in for the DigitalPersona U.are.U fingerprint reader SDK (DPUruNet, not served by a
// registry). Devices are not rebuilt: only the members WinSocket calls, and no reader is attached.
using System;
using System.Collections.Generic;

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

    /// <summary>A reader; none is ever attached, so no instance is handed out.</summary>
    public class Reader : IDisposable
    {
        public delegate void CaptureCallback(CaptureResult result);
        public event CaptureCallback On_Captured;

        private Reader() { }

        public Capabilities Capabilities { get; } = new Capabilities();
        public ReaderStatus Status { get; } = new ReaderStatus { Status = Constants.ReaderStatuses.DP_STATUS_FAILURE };
        public Constants.ResultCode Open(Constants.CapturePriority priority) { return Constants.ResultCode.DP_DEVICE_FAILURE; }
        public Constants.ResultCode Calibrate() { return Constants.ResultCode.DP_DEVICE_FAILURE; }
        public Constants.ResultCode GetStatus() { return Constants.ResultCode.DP_DEVICE_FAILURE; }
        public Constants.ResultCode CaptureAsync(Constants.Formats.Fid format, Constants.CaptureProcessing processing, int resolution) { return Constants.ResultCode.DP_DEVICE_FAILURE; }
        public Constants.ResultCode CancelCapture() { return Constants.ResultCode.DP_DEVICE_FAILURE; }
        public Constants.ResultCode Reset() { return Constants.ResultCode.DP_DEVICE_FAILURE; }
        public void Dispose() { }
    }

    public class ReaderCollection : List<Reader>
    {
        /// <summary>No reader is attached: the list is always empty.</summary>
        public static ReaderCollection GetReaders() { return new ReaderCollection(); }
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
        /// <summary>Only a reader's capture gives a Fid, and no reader is attached.</summary>
        public static DataResult<Fmd> CreateFmdFromFid(Fid fid, Constants.Formats.Fmd format)
        {
            return new DataResult<Fmd> { ResultCode = Constants.ResultCode.DP_DEVICE_FAILURE };
        }
    }

    public static class Comparison
    {
        public static CompareResult Compare(Fmd first, int firstView, Fmd second, int secondView)
        {
            return new CompareResult { ResultCode = Constants.ResultCode.DP_DEVICE_FAILURE, Score = int.MaxValue };
        }
    }
}
