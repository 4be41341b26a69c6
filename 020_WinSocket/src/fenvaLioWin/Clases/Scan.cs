using System;
using System.Text;
using System.Collections;
using Microsoft.PointOfService;
using Trace;
using System.Globalization;
using Newtonsoft.Json;
using System.Configuration;
using System.Runtime.InteropServices;

namespace fenvaLioWin.Clases
{
    public class Scan
    {
        /* Variables Globales */
        public Scanner oScanner;
        PosExplorer posExplorer;

        [DllImport("user32.dll")]
        public static extern void keybd_event(uint bVk,
            uint bScan, long dwFlags, long dwExtraInfo);

        [DllImport("user32.dll")]
        public static extern uint VkKeyScan(char ch);
        string gsdispositivo = "";
        /* Conexion al Dispositivo */
        public void Connect(PosCommon posCommon)
        {
            posExplorer = new PosExplorer();

            if (ConfigurationManager.AppSettings["DispositivoScan"] != null)
                gsdispositivo = ConfigurationManager.AppSettings["DispositivoScan"];


            foreach (DeviceInfo device in (ReadOnlyCollectionBase)posExplorer.GetDevices(DeviceType.Scanner))
            {
                /* Dispositivo */
                if (device.ServiceObjectName == gsdispositivo)
                {
                    LoadScaner(device, posCommon);
                    break;
                }
            }


        }

        public void LoadScaner(DeviceInfo device, PosCommon posCommon)
        {
            try
            {
                we7Trace.GetInstance.escribir(4, "LoadScaner", "Entro");

                posCommon = (PosCommon)posExplorer.CreateInstance(device);
                we7Trace.GetInstance.escribir(4, "LoadScaner", "Creo");

                posCommon.Open();
                we7Trace.GetInstance.escribir(4, "LoadScaner", "Abrio");

                oScanner = (Scanner)posCommon;

                /* Manejador de eventos */
                oScanner.DataEvent += new DataEventHandler(Scanner_DataEvent);

                we7Trace.GetInstance.escribir(4, "LoadScaner", posCommon.Claimed.ToString());
                if (!posCommon.Claimed)
                {
                    posCommon.Claim(1000);
                }
                we7Trace.GetInstance.escribir(4, "LoadScaner", "Claim");

                posCommon.DeviceEnabled = true;
                we7Trace.GetInstance.escribir(4, "LoadScaner", "Device Enabled");

                System.Reflection.PropertyInfo pi = null;
                pi = posCommon.GetType().GetProperty("DataEventEnabled"); if (pi != null) { pi.SetValue(posCommon, true, null); }

                oScanner.DecodeData = true;
                we7Trace.GetInstance.escribir(4, "LoadScaner", "Decode Data");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(4, "Error", ex.Message);
            }
        }


        private void Scanner_DataEvent(object sender, DataEventArgs e)
        {
            try
            {
                we7Trace.GetInstance.escribir(4, "ScannerEvent", "Entro");
                we7Trace.GetInstance.escribir(4, "ScannerEvent", Encoding.UTF8.GetString(oScanner.ScanDataLabel));
                /* Datos en bytes */
                byte[] datos = oScanner.ScanData;

                we7Trace.GetInstance.escribir(4, "ScannerEvent", "ScanData: " + datos);

                uint claveAscii = 0;
                int claveEnter = 0;

                string sScanData = "Raw Data: ";

                /* Raw Data */
                we7Trace.GetInstance.escribir(4, "ScannerEvent", "Raw Data");
                for (int x = 0; x < datos.Length; x++)
                    sScanData += (datos[x]).ToString(CultureInfo.CurrentCulture) + " ";

                sScanData += "\r\n";

                sScanData += "Formatted Data: ";

                /* Formattted Data */
                we7Trace.GetInstance.escribir(4, "ScannerEvent", "Formatted Data");
                datos = oScanner.ScanDataLabel;
                for (int x = 0; x < datos.Length; x++)
                {
                    claveAscii = VkKeyScan((char)datos[x]);
                    keybd_event(claveAscii, 0, 0, 0);
                    keybd_event(claveAscii, 0, 2, 0);
                    sScanData += ((char)datos[x] ).ToString();
                }

                claveEnter = 10;
                claveAscii = VkKeyScan((char)claveEnter);
                keybd_event(claveAscii, 0, 0, 0);
                keybd_event(claveAscii, 0, 2, 0);

                sScanData += "\r\n";

                sScanData += "Symbology: " + oScanner.ScanDataType.ToString() + "\r\n";

                we7Trace.GetInstance.escribir(4, "ScannerEvent", "ScanDataType");

                sScanData += "\r\n";

                Console.WriteLine(sScanData);

                /* Cuando el evento ha sido tratado */
                oScanner.DataEventEnabled = true;
                we7Trace.GetInstance.escribir(4, "ScannerEvent", "DataEvent Activado");

            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(4, "Error", ex.Message);
            }
        }
    }
}
