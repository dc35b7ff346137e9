/*
 * Loads departments from the "REPARTI" sheet of an Excel workbook into a list of Reparto objects
 * and counts the rows it rejects. CaricaFileReparti opens the file, gets a reader from
 * CommonElements and walks the matching sheet's rows by fixed column positions: code, description
 * and VAT rate. A row is kept only if its code and rate are numeric and its description is not
 * empty. The rate is stored as a decimal through CommonElements.ConvertToDecimal. Callers read
 * ListaRepartiCaricata and RecordScartati after the call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ExcelDataReader;
using System.Data;

namespace VRCaricaArchivi.Excell
{
    public class GestioneRepartiExcell
    {
        #region Enumeratori
        /// <summary>
        /// gestione campi
        /// </summary>
        private enum CampiFileXml
        {
            Codice_Reparto = 0,
            Descrizione_Reparto = 1,
            Aliquota_iva = 2
        }
        #endregion Enumeratori

        #region Costanti
        /// <summary>
        /// Compared with the sheet name after ToUpper, so "Reparti" also matches.
        /// </summary>
        const String TABLE_NAME = "REPARTI";
        #endregion Costanti
        #region Variabili
        private List<Reparto> _ListaRepartiCaricata;
        /// <summary>
        /// Only the constructor or the setter resets this, so the count adds up across repeated
        /// loads.
        /// </summary>
        private int _RecordScartati;
        #endregion 

        #region Gestioni
        /// <summary>
        /// Istanzia la classe e azzera tutto
        /// </summary>
        public GestioneRepartiExcell()
        {
            this._ListaRepartiCaricata = new List<Reparto>();
            this._RecordScartati = 0;
        }

        /// <summary>
        /// carica il file Excell dei reparti
        /// </summary>
        /// <param name="NomeFile"></param>
        /// <param name="msgErr"></param>
        public int CaricaFileReparti(String NomeFile, out String msgErr)
        {
            int ret = 0;
            msgErr = String.Empty;
            FileStream stream = null;

            try
            {
                // Clears the list but not the discard counter.
                this._ListaRepartiCaricata.Clear();
                stream = File.Open(NomeFile, FileMode.Open, FileAccess.Read);
                IExcelDataReader reader = CommonElements.CreateReader(stream, CommonElements.IsXml(NomeFile));

                DataSet ds = reader.AsDataSet();

                foreach (DataTable tbl in ds.Tables)
                {
                    if (tbl.TableName.ToUpper() == TABLE_NAME)
                    {
                        foreach (DataRow row in tbl.Rows)
                        {
                            String Col1 = String.Empty, Col2 = String.Empty, Col3 = String.Empty;

                            // Empty cells come back as DBNull, which prints as an empty string.
                            // All three columns are indexed without a count check, so a sheet with
                            // fewer than three columns throws and the load returns -1.
                            if (row[(int)CampiFileXml.Codice_Reparto] != null)
                                Col1 = row[(int)CampiFileXml.Codice_Reparto].ToString();
                            if (row[(int)CampiFileXml.Descrizione_Reparto] != null)
                                Col2 = row[(int)CampiFileXml.Descrizione_Reparto].ToString();
                            if (row[(int)CampiFileXml.Aliquota_iva] != null)
                                Col3 = row[(int)CampiFileXml.Aliquota_iva].ToString();

                            Boolean Ok = true;

                            // Code and rate must parse as Double in the current culture and the
                            // description must not be empty. A text header row in the first row is
                            // discarded and counted.
                            if (!CommonElements.isNumeric(Col1))
                                Ok = false;
                            else if (!CommonElements.isNumeric(Col3))
                                Ok = false;
                            else if (Col2.CompareTo(String.Empty) == 0)
                                Ok = false;

                            if (Ok == false)
                            {
                                this._RecordScartati++;
                                continue;
                            }

                            Reparto NuovoReparto = new Reparto()
                            {
                                Codice = Col1,
                                Descrizione = Col2,
                                AliquotaIva = CommonElements.ConvertToDecimal(Col3)
                            };

                            this._ListaRepartiCaricata.Add(NuovoReparto);
                        }
                        // Only the first matching sheet is read. With no such sheet the list stays
                        // empty and the method returns 0.
                        break;
                    }
                }

                // Close is not reached when an exception is thrown; the finally below closes the
                // file then.
                reader.Close();

            }
            catch (Exception ex)
            {
                // Rows added before the failure stay in the list, and msgErr holds the full
                // exception text.
                ret = -1;
                msgErr = ex.ToString();
            }
            finally
            {
                // The file is closed after an error too.
                if (stream != null)
                    stream.Close();
            }

            return ret;
        }

        /// <summary>
        /// lista dei reparti caricata
        /// </summary>
        public List<Reparto> ListaRepartiCaricata
        {
            get { return _ListaRepartiCaricata; }
            // A list assigned here is the one the next load clears and fills.
            set { _ListaRepartiCaricata = value; }
        }

        /// <summary>
        /// records scartati dal caricamento
        /// </summary>
        public int RecordScartati
        {
            get { return _RecordScartati; }
            set { _RecordScartati = value; }
        }
        #endregion Gestioni
    }
}
