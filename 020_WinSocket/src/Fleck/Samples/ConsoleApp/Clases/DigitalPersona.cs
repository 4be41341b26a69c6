/*
 * Verifies a live fingerprint against one stored template through the DPUruNet SDK.
 * validarAutenticacion imports the Base64 template into firstFinger, resets the shared flags,
 * opens the first reader and starts an asynchronous capture. The SDK then calls OnCaptured, which
 * compares the capture with firstFinger and sets resultado and capturo. The calling thread polls
 * capturo once per second for up to 15 passes. It then cancels, resets, disposes and clears the
 * reader, so the next call starts again with OpenReader.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using DPUruNet;

namespace Fleck.Samples.ConsoleApp.Clases
{
    class DigitalPersona
    {
        /// <summary>
        /// Holds the last extracted capture; it is cleared at the start of each validation and
        /// replaced by each callback.
        /// </summary>
        private DPUruNet.DataResult<DPUruNet.Fmd> capture = null;
        DPUruNet.Reader reader;
        /// <summary>
        /// Holds the template that each capture is compared against. If it is null when a capture
        /// arrives, the comparison throws, the catch in OnCaptured absorbs the exception and
        /// capturo stays false.
        /// </summary>
        private DataResult<Fmd> firstFinger;
        private string sResultado;
        private bool bCapturo;

        public DigitalPersona()
        {
        }

        public string resultado { 
            // Synchronized accessors lock on this instance. The getters and setters of resultado
            // and capturo therefore share one lock between the capture callback and the polling
            // loop.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get 
            {
                return sResultado;
            } 
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                sResultado = value;
            }
        }
        public bool capturo
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return bCapturo;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                bCapturo = value;
                // The 150 ms pause runs while the instance lock is held, so any other access to
                // resultado or capturo waits for it as well.
                System.Threading.Thread.Sleep(150);
            }
        }

        /// <summary>
        /// Reuses a reader already held in the field, and otherwise takes the first one listed.
        /// Returns false when no reader is found or when the exclusive open does not return
        /// DP_SUCCESS.
        /// </summary>
        public bool OpenReader()
        {
            Constants.ResultCode result = Constants.ResultCode.DP_DEVICE_FAILURE;

            ReaderCollection readers = ReaderCollection.GetReaders();
            System.Console.WriteLine(readers.Count);

            if (reader == null && readers.Count > 0)
            {
                reader = readers[0];
            }

            if (reader != null)
            {
                result = reader.Open(Constants.CapturePriority.DP_PRIORITY_EXCLUSIVE);
                if (result != Constants.ResultCode.DP_SUCCESS)
                {
                    return false;
                }

                return true;
            } else
            {
                return false;
            }
        }
        public void StartCaptureAsync()
        {
            // The handler is attached before CaptureAsync starts, so the result of this capture
            // reaches OnCaptured.
            reader.On_Captured += new Reader.CaptureCallback(this.OnCaptured);

            reader.Calibrate();
            
            CaptureFingerAsync();

        }

        /// <summary>
        /// Turns any failure into false, including an exception from GetStatus. The capture uses
        /// the ANSI image format and the reader's first listed resolution.
        /// </summary>
        public bool CaptureFingerAsync()
        {
            try
            {
                GetStatus();

                Constants.ResultCode captureResult = reader.CaptureAsync(Constants.Formats.Fid.ANSI, Constants.CaptureProcessing.DP_IMG_PROC_DEFAULT, reader.Capabilities.Resolutions[0]);
                if (captureResult != Constants.ResultCode.DP_SUCCESS)
                {
                    throw new Exception("" + captureResult);
                }

                return true;
            }

            catch (Exception e)
            {
                return false;
            }
        }


        /// <summary>
        /// Throws when the status query fails, or when the reader is in any state other than busy,
        /// needing calibration or ready. A busy reader only causes a 50 ms pause, and the method
        /// returns without checking again.
        /// </summary>
        public void GetStatus()
        {
            Constants.ResultCode result = reader.GetStatus();

            if (result != Constants.ResultCode.DP_SUCCESS)
            {
                throw new Exception("" + result);
            }

            if ((reader.Status.Status == Constants.ReaderStatuses.DP_STATUS_BUSY))
            {
                System.Threading.Thread.Sleep(50);
            }
            else if ((reader.Status.Status == Constants.ReaderStatuses.DP_STATUS_NEED_CALIBRATION))
            {
                reader.Calibrate();
            }   
            else if ((reader.Status.Status != Constants.ReaderStatuses.DP_STATUS_READY))
            {
                throw new Exception("Reader Status - " + reader.Status.Status);
            }
        }



        /// <summary>
        /// Event handler for the OnCaptured event.
        /// </summary>
        /// <param name="captureResult">Result of the capture operation.</param>
        private void OnCaptured(CaptureResult captureResult)
        {
            try
            {

                // Converts the captured image into an ANSI template so that it has the same format
                // as firstFinger.
                capture = FeatureExtraction.CreateFmdFromFid(captureResult.Data, Constants.Formats.Fmd.ANSI);



                DPUruNet.CompareResult compareResult = Comparison.Compare(firstFinger.Data, 0, capture.Data, 0);
                if (compareResult.ResultCode == Constants.ResultCode.DP_SUCCESS)
                {
                    // The match text is set only when the comparison succeeds with a score from 0
                    // to 100 inclusive; otherwise resultado keeps the default no-match text.
                    if (compareResult.Score >= 0 && compareResult.Score <= 100)
                    {

                        resultado = "Hay huellas que coinciden";
                    }
                }

                // Setting capturo ends the polling loop in validarAutenticacion. An exception
                // earlier in the try skips this line, so the loop then runs until its 15-pass
                // limit.
                capturo = true;

            }
            catch (Exception e)
            {


            }



        }

        public String validarAutenticacion(string cedula, string posicion, string huella)
        {

            byte[] base64EncodedBytes = Convert.FromBase64String(huella);

            int t = Convert.ToInt32(Constants.Formats.Fmd.ANSI);
            

            // The stored template must be ANSI FMD data. An invalid Base64 string throws
            // FormatException at the decode above, before the reader is touched, and the exception
            // reaches the caller.
            firstFinger = Importer.ImportFmd(base64EncodedBytes, Constants.Formats.Fmd.ANSI, Constants.Formats.Fmd.ANSI);
            
            int intentos = 0;
            // These are reset before the reader is opened, so a result left by a previous call
            // cannot end this call's wait early.
            this.capture = null;
            capturo = false;
            resultado = "No hay huellas que coincidan";

            // When no reader exists or the open fails, the default text is returned without
            // capturing.
            if (!OpenReader())
            {
                return resultado;
            }

            
            StartCaptureAsync();
            



            // Example: if no callback arrives, each pass prints the status, resets the reader on
            // DP_INVALID_DEVICE and sleeps 1 s. The loop stops when intentos reaches 15, after
            // about 15 s.
            while (!(this.capturo))
            {
                System.Console.WriteLine(this.reader.GetStatus());
                if (this.reader.GetStatus() == Constants.ResultCode.DP_INVALID_DEVICE)
                {
                    this.reader.Reset();
                }
                System.Threading.Thread.Sleep(1000);

                intentos++;


                if (intentos == 15 || capturo == true)
                {
                    break;
                }
            }

            // Cleanup runs after both a match and a timeout. Clearing the field makes the next
            // OpenReader look up the reader list again.
            reader.CancelCapture();
            reader.Reset();
            reader.Dispose();
            reader = null;

            return resultado;
            
        }
    }
}
