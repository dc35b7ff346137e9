/*
 * Loads article rows from the "ARTICOLI" sheet of an Excel workbook into a list of Articolo
 * objects and counts the rows it rejects. CaricaFileArticoli opens the file, gets a reader from
 * CommonElements, turns the workbook into a DataSet and reads each row of the matching sheet by
 * fixed column positions. A row is kept only if its code, department and price are numeric and its
 * description is not empty. The type column then drives the helper methods that set price, unit of
 * measure and decimals: types 1 to 6 get "Kg", two decimals and a price of at least 1 when it is
 * zero. Callers read the results afterwards through ListaArticoliCaricata and RecordScartati.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using ExcelDataReader;

namespace VRCaricaArchivi.Excell
{
    public class GestioneArticoliExcell
    {
        #region Enumeratori
        /// <summary>
        /// gestione campi
        /// </summary>
        private enum CampiFileXml
        {
            /// <summary>
            /// Zero-based column positions in the sheet. The first four are always indexed; the
            /// last four are read only when the sheet has that many columns.
            /// </summary>
            Codice_Articolo = 0,
            Descrizione_Articolo = 1,
            Codice_Reparto = 2,
            Prezzo_principale = 3,
            Codice_EAN = 4,
            Tipo_Articolo = 5,
            Unita_Di_Misura = 6,
            Numero_Decimali = 7
        }

        /// <summary>
        /// The number in the type column (index 5) is cast to this enum. TipoArticolo turns
        /// anything outside 0 to 8 into Generico, and members 1 to 6 share the Kg, two-decimal and
        /// minimum-price handling.
        /// </summary>
        public enum TipologieArticoli
        {
            Generico = 0,
            Cod6Prez5 = 1,
            Cod6Qta5=2,
            Cod6Prez6=3,
            Cod6Qta6=4,
            Cod7Prez5 = 5,
            Cod7Qta5 =6,
            Gratta_e_Vinci=7,
            Coperto=8
        }
        #endregion Enumeratori

        #region Costanti
        /// <summary>
        /// Compared with the sheet name after ToUpper, so a sheet named "Articoli" also matches.
        /// </summary>
        const String TABLE_NAME = "ARTICOLI";
        #endregion Costanti
        #region Variabili
        private List<Articolo> _ListaArticoliCaricata;
        /// <summary>
        /// Only the constructor or the setter resets this. CaricaFileArticoli adds to it on every
        /// call, so two loads of a file with 3 bad rows report 6.
        /// </summary>
        private int _RecordScartati;
        #endregion 

        /// <summary>
        /// Istanzia la classe e azzera tutto
        /// </summary>
        public GestioneArticoliExcell()
        {
            this._ListaArticoliCaricata = new List<Articolo>();
            this._RecordScartati = 0;
        }

        /// <summary>
        /// carica il file Excell degli articoli
        /// </summary>
        /// <param name="NomeFile"></param>
        /// <param name="msgErr"></param>
        public int CaricaFileArticoli(String NomeFile, out String msgErr)
        {
            int ret = 0;
            msgErr = String.Empty;
            FileStream stream = null;

            try
            {
                // Clears the list but not the discard counter. Because the setter can replace the
                // list, this also empties any list a caller assigned.
                this._ListaArticoliCaricata.Clear();
                stream = File.Open(NomeFile, FileMode.Open, FileAccess.Read);
                IExcelDataReader reader = CommonElements.CreateReader(stream, CommonElements.IsXml(NomeFile));

                // AsDataSet without configuration treats the first row as data, so a text header
                // row fails the numeric checks and is counted in RecordScartati.
                DataSet ds = reader.AsDataSet();

                foreach(DataTable tbl in ds.Tables)
                {
                    if (tbl.TableName.ToUpper() == TABLE_NAME)
                    {
                        foreach (DataRow row in tbl.Rows)
                        {
                            // Every field starts empty, so a missing optional column leaves "" and
                            // the helpers fall back to their defaults.
                            String Col1 = String.Empty,
                                   Col2 = String.Empty,
                                   Col3 = String.Empty,
                                   Col4 = String.Empty,
                                   Col5 = String.Empty,
                                   Col6 = String.Empty,
                                   Col7 = String.Empty,
                                   Col8 = String.Empty;

                            // Empty cells come back as DBNull, not null, and DBNull prints as an
                            // empty string. The first four columns are indexed without a count
                            // check, so a sheet with fewer than four columns throws here and the
                            // load returns -1.
                            if (row[(int)CampiFileXml.Codice_Articolo] != null)
                                Col1 = row[(int)CampiFileXml.Codice_Articolo].ToString();
                            if (row[(int)CampiFileXml.Descrizione_Articolo] != null)
                                Col2 = row[(int)CampiFileXml.Descrizione_Articolo].ToString();
                            if (row[(int)CampiFileXml.Codice_Reparto] != null)
                                Col3 = row[(int)CampiFileXml.Codice_Reparto].ToString();
                            if (row[(int)CampiFileXml.Prezzo_principale] != null)
                                Col4 = row[(int)CampiFileXml.Prezzo_principale].ToString();
                            // Columns 4 to 7 are optional. With 5 columns the EAN is read while
                            // type, unit and decimals stay empty, giving Generico, "Pz" and 0
                            // decimals.
                            if(tbl.Columns.Count>= (int)CampiFileXml.Codice_EAN + 1)
                                if (row[(int)CampiFileXml.Codice_EAN] != null)
                                    Col5 = row[(int)CampiFileXml.Codice_EAN].ToString();
                            if (tbl.Columns.Count >= (int)CampiFileXml.Tipo_Articolo + 1)
                                if (row[(int)CampiFileXml.Tipo_Articolo] != null)
                                    Col6 = row[(int)CampiFileXml.Tipo_Articolo].ToString();
                            if (tbl.Columns.Count >= (int)CampiFileXml.Unita_Di_Misura + 1)
                                if (row[(int)CampiFileXml.Unita_Di_Misura] != null)
                                    Col7 = row[(int)CampiFileXml.Unita_Di_Misura].ToString();
                            if (tbl.Columns.Count >= (int)CampiFileXml.Numero_Decimali + 1)
                                if (row[(int)CampiFileXml.Numero_Decimali] != null)
                                    Col8 = row[(int)CampiFileXml.Numero_Decimali].ToString();


                            Boolean Ok = true;

                            // Price, department and code must parse as Double in the current
                            // culture, and the description must not be empty; the first failing
                            // test decides. A description of only spaces passes.
                            if (!CommonElements.isNumeric(Col4))
                                Ok = false;
                            else if (!CommonElements.isNumeric(Col3))
                                Ok = false;
                            else if (!CommonElements.isNumeric(Col1))
                                Ok = false;
                            else if (Col2.CompareTo(String.Empty) == 0)
                                Ok = false;

                            if (Ok == false)
                            {
                                this._RecordScartati++;
                                continue;
                            }

                            // TipoArticolo(Col6) is evaluated once for each property; it gives the
                            // same result for the same text, so all four values agree.
                            Articolo Articol = new Articolo()
                            {
                                Codice = Col1,
                                Descrizione = Col2,
                                CodiceReparto = Col3,
                                TipoArticolo= TipoArticolo(Col6),
                                CodiceEAN= Col5,
                                PrezzoVendita= PrezzoSicuro((TipologieArticoli)TipoArticolo(Col6), Col4),
                                UnitaDiMisura= UM((TipologieArticoli)TipoArticolo(Col6), Col7),
                                numDecimali=decimaliArticolo((TipologieArticoli)TipoArticolo(Col6),Col8)
                            };

                            this._ListaArticoliCaricata.Add(Articol);
                        }
                        // Only the first sheet named ARTICOLI is read. If no sheet matches, the
                        // list stays empty and the method still returns 0.
                        break;
                    }
                }
                
                // This is skipped when an exception is thrown; the finally block still closes the
                // file stream.
                reader.Close();

            }
            catch (Exception ex)
            {
                // Rows added before the failure stay in the list. msgErr holds the full exception
                // text, including the stack trace.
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
        /// da stringa a tipologie di articolo
        /// </summary>
        /// <param name="datistringa"></param>
        /// <returns></returns>
        private int TipoArticolo(String datistringa)
        {
            // Empty or non-numeric text leaves 0, which is Generico; for example "7" gives
            // Gratta_e_Vinci.
            int numero = 0;

            if (CommonElements.isNumeric(datistringa))
            {
                // Text such as "2.5" passes the numeric check but is not a whole number: TryParse
                // then leaves 0, so the article becomes Generico.
                Int32.TryParse(datistringa, out numero);
            }

            int ritorno = 0;

            // Any defined value passes through unchanged, and anything else, such as 12 or -1,
            // becomes 0.
            switch ((TipologieArticoli)numero)
            { //forzo 0
                case TipologieArticoli.Generico:
                case TipologieArticoli.Cod6Prez5:
                case TipologieArticoli.Cod6Qta5:
                case TipologieArticoli.Cod6Prez6:
                case TipologieArticoli.Cod6Qta6:
                case TipologieArticoli.Cod7Prez5:
                case TipologieArticoli.Cod7Qta5:
                case TipologieArticoli.Gratta_e_Vinci:
                case TipologieArticoli.Coperto:
                    ritorno = numero;
                    break;
                default:
                    ritorno = 0;
                    break;
            }

            return ritorno;
        }
        

        /// <summary>
        /// Sets 2 decimals for types 1 to 6 and 0 otherwise; a whole number in the sheet overrides
        /// this, with its sign removed, so "-3" gives 3.
        /// </summary>
        private int decimaliArticolo(TipologieArticoli tipo, String datistringa)
        {
            int decimali = 0;
            switch (tipo)
            {
                case TipologieArticoli.Cod6Prez5:
                case TipologieArticoli.Cod6Qta5:
                case TipologieArticoli.Cod6Prez6:
                case TipologieArticoli.Cod6Qta6:
                case TipologieArticoli.Cod7Prez5:
                case TipologieArticoli.Cod7Qta5:
                    decimali = 2;
                    break;
                default:
                    decimali = 0;
                    break;
            }

            int numero;
            // A value that is not a whole number, such as "1.5", keeps the default of its type.
            if (CommonElements.isNumeric(datistringa) && Int32.TryParse(datistringa, out numero))
            {
                decimali =Math.Abs(numero);
            }

            return decimali;
        }


        /// <summary>
        /// Converts with CommonElements.ConvertToDecimal, so "1.234,50" becomes 1234.50. For types
        /// 1 to 6 a price of 0 becomes 1, while other types keep 0. Negative prices are kept for
        /// every type.
        /// </summary>
        private decimal PrezzoSicuro(TipologieArticoli tipo, String datistringa)
        {
            decimal Prezzo = CommonElements.ConvertToDecimal(datistringa);
            switch (tipo)
            {
                case TipologieArticoli.Cod6Prez5:
                case TipologieArticoli.Cod6Qta5:
                case TipologieArticoli.Cod6Prez6:
                case TipologieArticoli.Cod6Qta6:
                case TipologieArticoli.Cod7Prez5:
                case TipologieArticoli.Cod7Qta5:
                    if (Prezzo == 0)
                        Prezzo = 1;
                    break;
            }

            return Prezzo;
        }

        /// <summary>
        /// unità di misura
        /// </summary>
        /// <param name="tipo"></param>
        /// <param name="dati"></param>
        /// <returns></returns>
        private String UM(TipologieArticoli tipo, String dati)
        {
            // Types 1 to 6 default to "Kg" and all others to "Pz". Any non-blank text in the unit
            // column, for example "Lt", replaces the default as written; text of only spaces keeps
            // the default.
            String um = "Pz";

            switch (tipo)
            {
                case TipologieArticoli.Cod6Prez5:
                case TipologieArticoli.Cod6Qta5:
                case TipologieArticoli.Cod6Prez6:
                case TipologieArticoli.Cod6Qta6:
                case TipologieArticoli.Cod7Prez5:
                case TipologieArticoli.Cod7Qta5:
                    um = "Kg";
                    break;
                default:
                    um = "Pz";
                    break;
            }
            if (!String.IsNullOrEmpty(dati))
            {
                if (!String.IsNullOrWhiteSpace(dati))
                {
                    um = dati;
                }
            }
            return um;
        }

        /// <summary>
        /// lista degli articoli caricata
        /// </summary>
        public List<Articolo> ListaArticoliCaricata
        {
            get { return _ListaArticoliCaricata; }
            // A list assigned here becomes the one that the next load clears and fills.
            set { _ListaArticoliCaricata = value; }
        }

        /// <summary>
        /// records scartati dal caricamento
        /// </summary>
        public int RecordScartati
        {
            get { return _RecordScartati; }
            // This setter is the only way to reset the discard count between loads.
            set { _RecordScartati = value; }
        }

        
    }
}
