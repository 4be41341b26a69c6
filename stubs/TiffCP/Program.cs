// Stand-in for LibTiff.NET's tiffcp tool (BitMiracle.TiffCP.Program, not in the served package):
// only Program.Main as Documentos calls it, Main(new[] { "in.tif,N", ..., "out.tiff" }). Each input
// names a file and, after commas, the directories (pages) to take, all of them when none is
// given; the pages are copied, in order, into the output file. The work is done with the served
// BitMiracle.LibTiff.NET: each page is read as RGBA and written as an uncompressed RGB page.
using System;
using System.Collections.Generic;
using BitMiracle.LibTiff.Classic;

namespace BitMiracle.TiffCP
{
    public class Program
    {
        public static void Main(string[] args)
        {
            var names = new List<string>();
            foreach (string a in args)
                if (!a.StartsWith("-")) names.Add(a);
            if (names.Count < 2)
                throw new ArgumentException("usage: tiffcp input[,dir...] ... output");

            using (Tiff output = Tiff.Open(names[names.Count - 1], "w"))
            {
                if (output == null) throw new InvalidOperationException("Cannot create " + names[names.Count - 1]);
                for (int i = 0; i < names.Count - 1; i++)
                {
                    string[] parts = names[i].Split(',');
                    using (Tiff input = Tiff.Open(parts[0], "r"))
                    {
                        if (input == null) throw new InvalidOperationException("Cannot open " + parts[0]);
                        var dirs = new List<short>();
                        for (int p = 1; p < parts.Length; p++) dirs.Add(short.Parse(parts[p]));
                        if (dirs.Count == 0)
                            for (short d = 0; d < input.NumberOfDirectories(); d++) dirs.Add(d);
                        foreach (short d in dirs)
                        {
                            if (!input.SetDirectory(d)) throw new ArgumentException(parts[0] + " has no directory " + d);
                            CopyPage(input, output);
                        }
                    }
                }
            }
        }

        private static void CopyPage(Tiff input, Tiff output)
        {
            int width = input.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
            int height = input.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
            var raster = new int[width * height];
            if (!input.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT))
                throw new InvalidOperationException("Cannot read the page");

            output.SetField(TiffTag.IMAGEWIDTH, width);
            output.SetField(TiffTag.IMAGELENGTH, height);
            output.SetField(TiffTag.SAMPLESPERPIXEL, 3);
            output.SetField(TiffTag.BITSPERSAMPLE, 8);
            output.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT);
            output.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
            output.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB);
            output.SetField(TiffTag.COMPRESSION, Compression.NONE);
            output.SetField(TiffTag.ROWSPERSTRIP, height);
            FieldValue[] xres = input.GetField(TiffTag.XRESOLUTION), yres = input.GetField(TiffTag.YRESOLUTION);
            FieldValue[] unit = input.GetField(TiffTag.RESOLUTIONUNIT);
            if (xres != null) output.SetField(TiffTag.XRESOLUTION, xres[0].ToFloat());
            if (yres != null) output.SetField(TiffTag.YRESOLUTION, yres[0].ToFloat());
            if (unit != null) output.SetField(TiffTag.RESOLUTIONUNIT, unit[0].ToInt());

            var line = new byte[width * 3];
            for (int y = 0; y < height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    int px = raster[y * width + x];
                    line[x * 3] = (byte)Tiff.GetR(px);
                    line[x * 3 + 1] = (byte)Tiff.GetG(px);
                    line[x * 3 + 2] = (byte)Tiff.GetB(px);
                }
                output.WriteScanline(line, y);
            }
            output.WriteDirectory();
        }
    }
}
