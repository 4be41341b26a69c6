using System;
using System.IO;
using NPOI.XSSF.UserModel;

namespace ServGenerales.Negocio
{
    // Objetivo: Permite leer todas las hojas de un archivo excel
    //                           (Puede realizar conversiones de hojas a formato CSV) 
    public class RNExcel
    {
        private XSSFWorkbook wb;
        public RNExcel(string filePath)
        {
            using (FileStream file = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                // XSSFWorkbook reads the whole .xlsx into memory, so the file can be closed once
                // the constructor ends.
                wb = new XSSFWorkbook(file);
                file.Close();
            }
        }
        public void ToCSV(int sheetIndex, String path)
        {
            // The sheet index is zero-based.
            var sheet = wb.GetSheetAt(sheetIndex);
            using (StreamWriter sw = new StreamWriter(path))
            {
                // LastRowNum is a zero-based index of the last row, so the bound is inclusive.
                // Rows that were never created come back null and are skipped without writing a
                // blank line.
                for (int rowIndex = 0; rowIndex <= sheet.LastRowNum; rowIndex++)
                {
                    NPOI.SS.UserModel.IRow row = sheet.GetRow(rowIndex);
                    if (row != null)
                    {
                        // Cells lists only cells that exist, so columns are walked by index and
                        // missing cells are written as empty fields. For example, A1="a" and C1="c"
                        // produce "a,,c".
                        for (int i = 0; i < row.LastCellNum; i++)
                        {
                            NPOI.SS.UserModel.ICell cell = row.GetCell(i);
                            string cellValue = cell == null ? "" : cell.ToString();

                            if (i > 0)
                            {
                                sw.Write(",");
                            }
                            sw.Write(cellValue);
                        }
                        sw.WriteLine();
                    }
                }
                sw.Close();
            }
        }
    }
}
