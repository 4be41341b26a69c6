using System;
using System.IO;
using BitMiracle.LibTiff.Classic;
using Documentos.Negocio;
using Xunit;

namespace Documentos.Tests
{
    public class RNDocumentosTests : IDisposable
    {
        private readonly string gsDir = Path.Combine(Path.GetTempPath(), "docs-conv-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;

        public RNDocumentosTests() { Directory.CreateDirectory(gsDir); }

        public void Dispose() { Directory.Delete(gsDir, true); }

        private static int Paginas(string sPdf)
        {
            var reader = new iTextSharp.text.pdf.PdfReader(sPdf);
            int n = reader.NumberOfPages;
            reader.Close();
            return n;
        }

        [Fact]
        public void ConvertirAPDFTurnsEachTiffPageIntoAPdfPage()
        {
            string sTiff = gsDir + "escaneo.tif";
            using (Tiff t = Tiff.Open(sTiff, "w"))
            {
                for (int p = 0; p < 2; p++)
                {
                    t.SetField(TiffTag.IMAGEWIDTH, 60);
                    t.SetField(TiffTag.IMAGELENGTH, 40);
                    t.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                    t.SetField(TiffTag.BITSPERSAMPLE, 8);
                    t.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK);
                    t.SetField(TiffTag.ROWSPERSTRIP, 40);
                    t.SetField(TiffTag.COMPRESSION, Compression.LZW);
                    var linea = new byte[60];
                    for (int y = 0; y < 40; y++) { for (int x = 0; x < 60; x++) linea[x] = (byte)(p * 120); t.WriteScanline(linea, y); }
                    t.WriteDirectory();
                }
            }

            string sPdf = new RNDocumentos("DEMO").convertirAPDF(sTiff, gsDir, "escaneo");

            Assert.Equal(gsDir + "escaneo.pdf", sPdf);
            Assert.Equal(2, Paginas(sPdf));
            Assert.False(File.Exists(sTiff));
        }
    }
}
