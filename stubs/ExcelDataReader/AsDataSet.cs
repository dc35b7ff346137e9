// Sostituisce: l'estensione AsDataSet() del pacchetto aggiuntivo di ExcelDataReader
// (non servito dal registro). Legge con il lettore di ExcelDataReader 3.6.0 una tabella per foglio,
// col nome del foglio, una riga per riga del foglio (intestazione compresa).
using System;
using System.Data;

namespace ExcelDataReader
{
    public static class ExcelDataReaderExtensions
    {
        public static DataSet AsDataSet(this IExcelDataReader reader)
        {
            DataSet ds = new DataSet();
            do
            {
                DataTable tbl = new DataTable(reader.Name);
                while (reader.Read())
                {
                    while (tbl.Columns.Count < reader.FieldCount)
                        tbl.Columns.Add("Column" + tbl.Columns.Count, typeof(object));
                    object[] valori = new object[reader.FieldCount];
                    for (int i = 0; i < valori.Length; i++)
                        valori[i] = reader.GetValue(i) ?? DBNull.Value;
                    tbl.Rows.Add(valori);
                }
                ds.Tables.Add(tbl);
            } while (reader.NextResult());
            return ds;
        }
    }
}
