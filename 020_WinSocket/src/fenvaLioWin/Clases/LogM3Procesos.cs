using System;
using System.Configuration;
using System.IO;

namespace fenvaLioWin.Clases
{
    /// <summary>
    /// Appends the M3 processes the point-of-sale page reports to a daily log in PathArchivoTrace.
    /// </summary>
    public class LogM3Procesos
    {
        public void AddToLog(string m3Proceso)
        {
            string carpeta = Path.Combine(ConfigurationManager.AppSettings["PathArchivoTrace"].ToString(), DateTime.Now.ToString("yyyyMMdd"));
            Directory.CreateDirectory(carpeta);
            File.AppendAllText(Path.Combine(carpeta, "LogM3Procesos.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + m3Proceso + Environment.NewLine);
        }
    }
}
