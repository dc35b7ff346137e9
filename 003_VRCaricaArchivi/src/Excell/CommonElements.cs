using System;
using System.IO;
using ExcelDataReader;

namespace VRCaricaArchivi.Excell
{
    public class CommonElements
    {
        /// <summary>
        /// Controlla se il file è in formato XML 
        /// </summary>
        /// <param name="nomefile"></param>
        /// <returns></returns>
        public static Boolean IsXml(string nomefile)
        {
            // Only the ".xls" extension, in any case, selects the binary reader; ".xlsx" or any
            // other extension goes to the Open XML reader.
            FileInfo ff = new FileInfo(nomefile);
            if (ff.Extension.ToLower() == ".xls")
                return false;
            return true;
        }

        /// <summary>
        /// Crea un struttura di lettura file scegliendo se si tratta di un xml o meno
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="OpenXml"></param>
        /// <returns></returns>
        public static IExcelDataReader CreateReader(FileStream stream, Boolean OpenXml)
        {
            if (OpenXml == false)
                return ExcelReaderFactory.CreateBinaryReader(stream);
            return ExcelReaderFactory.CreateOpenXmlReader(stream);
        }

        /// <summary>
        /// Controlla se un dato è numerico
        /// es. prezzi quantità codici
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static Boolean isNumeric(String val)
        {
            Boolean ret = false;
            Double d1;

            try
            {
                // TryParse uses the current culture, so whether "1.50" or "1,50" passes depends on
                // the machine's settings.
                ret = Double.TryParse(val, out d1);
            }
            catch
            {
            }
            return ret;
        }

        /// <summary>
        /// da stringa a decimale
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static Decimal ConvertToDecimal(String val)
        {
            Decimal ret = 0m;
            try
            {
                if (isNumeric(val))
                {
                    // Formatting 0.01 gives "0" plus the culture's
                    // decimal separator plus "01", so index 1 is that separator.
                    Char DecSep = 0.01m.ToString("0.00").ToCharArray()[1];
                    // With both ',' and '.' the last one is the decimal separator and the other
                    // one, the thousands separator, is dropped: "1.234,50" and "1,234.50" give
                    // 1234.50. Then both ',' and '.' become the local separator, so "1,50" and
                    // "1.50" both give 1.50.
                    if (val.Contains(",") && val.Contains("."))
                        val = val.Replace(val.LastIndexOf(',') > val.LastIndexOf('.') ? "." : ",", "");
                    ret = Convert.ToDecimal(val.Replace(',', DecSep).Replace('.', DecSep));
                }
            }
            catch
            {

            }
            // Non-numeric or failing input returns 0, not an error.
            return ret;
        }
    }
}
