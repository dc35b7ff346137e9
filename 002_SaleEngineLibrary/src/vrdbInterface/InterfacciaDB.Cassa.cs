/*
 * Reads and writes the register's own tables: payment forms, modifiers, drawer reasons, customers,
 * operators, prepaid cards, credit movements, handhelds and secondary registers. Single-record
 * reads pass a row-mapping lambda and a query with positional @p0, @p1… parameters to Riga, and
 * wrap it in Leggi together with an IDMsg code. Writes run Esegui inside Scrivi, which reports
 * through msgErr. Prepaid-card reads share CartaCompleta, so card and linked articles are always
 * loaded together. Secondary registers are numbered from 2, and the count of handhelds plus
 * registers is returned for comparison with the licence's terminals.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using StruttureDati;
using vrcorelib;

namespace vrdbInterface
{
    public partial class InterfacciaDB
    {
        #region Pagamenti, modificatori, causali, clienti, operatori

        /// <summary>
        /// Legge la forma di pagamento. Non trovata: err = DATO_NON_VALIDO.
        /// </summary>
        public RisultatiDB LeggiTender(string codiceTender, ref Tender tender, ref IDMsg err)
        {
            // Tipologia goes through Convert.ToByte, so a NULL column or a value above 255 throws
            // during mapping instead of producing a Tender.
            return Leggi(() => Riga(dr => new Tender
            {
                CodiceTender = Convert.ToString(dr["CodiceTender"]),
                AlfaTender = Convert.ToString(dr["AlfaTender"]),
                Tipologia = Convert.ToByte(dr["Tipologia"])
            }, "SELECT * FROM Tender WHERE CodiceTender = @p0", codiceTender), ref tender, ref err, IDMsg.Formato_dati_errato);
        }

        public RisultatiDB LeggiModificatore(string codice, ref Modificatori mod, ref IDMsg err)
        {
            // Segno is kept as text, as stored; ValorePredefinito uses Convert.ToDecimal, so a
            // NULL value throws rather than reading as zero.
            return Leggi(() => Riga(dr => new Modificatori
            {
                Codice = Convert.ToString(dr["Codice"]),
                Descrizione = Convert.ToString(dr["Descrizione"]),
                Tipologia = Convert.ToInt32(dr["Tipologia"]),
                Segno = Convert.ToString(dr["Segno"]),
                ValorePredefinito = Convert.ToDecimal(dr["ValorePredefinito"])
            }, "SELECT * FROM Modificatori WHERE Codice = @p0", codice), ref mod, ref err, IDMsg.Formato_dati_errato);
        }

        public RisultatiDB LeggiCausaleMovimento(int idCausale, ref CausaliCassetto causale, ref IDMsg err)
        {
            // TipoCausale is narrowed to a byte like Tender.Tipologia, so the same NULL and
            // over-255 rules apply.
            return Leggi(() => Riga(dr => new CausaliCassetto
            {
                id = Convert.ToInt32(dr["id"]),
                AlfaCausale = Convert.ToString(dr["AlfaCausale"]),
                CodiceTender = Convert.ToString(dr["CodiceTender"]),
                TipoCausale = Convert.ToByte(dr["TipoCausale"])
            }, "SELECT * FROM CausaliCassetto WHERE id = @p0", idCausale), ref causale, ref err, IDMsg.Formato_dati_errato);
        }

        public RisultatiDB LeggiCliente(int idCliente, ref Clienti cliente, ref IDMsg err)
        {
            // The text columns use "as string", so a NULL column becomes null. Convert.ToString
            // would turn DBNull into an empty string, and callers would no longer be able to tell
            // "not set" from "empty".
            return Leggi(() => Riga(dr => new Clienti
            {
                idCliente = Convert.ToInt32(dr["idCliente"]),
                CognomeRagSoc = dr["CognomeRagSoc"] as string,
                Nome = dr["Nome"] as string,
                PartitaIva = dr["PartitaIva"] as string,
                CodiceFiscale = dr["CodiceFiscale"] as string,
                Indirizzo = dr["Indirizzo"] as string,
                Civico = dr["Civico"] as string,
                CAP = dr["CAP"] as string,
                Citta = dr["Citta"] as string,
                Provincia = dr["Provincia"] as string,
                Nazionalita = dr["Nazionalita"] as string
            }, "SELECT * FROM Clienti WHERE idCliente = @p0", idCliente), ref cliente, ref err, IDMsg.Formato_dati_errato);
        }

        /// <summary>
        /// Both LeggiOperatore overloads share this mapping, so a column added here shows up in
        /// both. PWD keeps NULL as null, and each permission flag goes through
        /// Nullabile&lt;bool&gt;.
        /// </summary>
        private static Operatori RigaOperatore(IDataRecord dr)
        {
            return new Operatori
            {
                Codice = Convert.ToString(dr["Codice"]),
                Descrizione = Convert.ToString(dr["Descrizione"]),
                PWD = dr["PWD"] as string,
                Livello = Convert.ToInt32(dr["Livello"]),
                Attivo = Nullabile<bool>(dr["Attivo"]),
                AutorizzaAnnulloSct = Nullabile<bool>(dr["AutorizzaAnnulloSct"]),
                AutorizzaAperturaCassetto = Nullabile<bool>(dr["AutorizzaAperturaCassetto"]),
                AutorizzaCorrezione = Nullabile<bool>(dr["AutorizzaCorrezione"]),
                AutorizzaMaggManuali = Nullabile<bool>(dr["AutorizzaMaggManuali"]),
                AutorizzaPrezziAlternativi = Nullabile<bool>(dr["AutorizzaPrezziAlternativi"]),
                AutorizzaScontiManuali = Nullabile<bool>(dr["AutorizzaScontiManuali"]),
                AutorizzaSospensioneSct = Nullabile<bool>(dr["AutorizzaSospensioneSct"]),
                AutorizzaSupLimitiTender = Nullabile<bool>(dr["AutorizzaSupLimitiTender"])
            };
        }

        /// <summary>
        /// Legge l'operatore dal solo codice (badge letto dallo scanner). Non trovato: err = DATO_NON_VALIDO.
        /// </summary>
        public RisultatiDB LeggiOperatore(string codice, ref Operatori operatore, ref IDMsg err)
        {
            return Leggi(() => Riga(RigaOperatore, "SELECT * FROM Operatori WHERE Codice = @p0", codice), ref operatore, ref err, IDMsg.Formato_dati_errato);
        }

        /// <summary>
        /// Legge l'operatore da codice e password. Codice o password errati: err = DATO_NON_VALIDO.
        /// </summary>
        public RisultatiDB LeggiOperatore(string codice, string pwd, ref Operatori operatore, ref IDMsg err)
        {
            // IFNULL on both sides makes a stored NULL password equal to an empty one. For
            // example, PWD NULL and pwd "" both compare as '' and the operator is found.
            return Leggi(() => Riga(RigaOperatore, "SELECT * FROM Operatori WHERE Codice = @p0 AND IFNULL(PWD, '') = IFNULL(@p1, '')", codice, pwd),
                ref operatore, ref err, IDMsg.Formato_dati_errato);
        }

        #endregion

        #region Carte prepagate

        private CartePrepagate CartaCompleta(string barcode)
        {
            // Barcode is read from the row here, but the linked rows below take it from the
            // parameter.
            CartePrepagate carta = Riga(dr => new CartePrepagate
            {
                Barcode = Convert.ToString(dr["Barcode"]),
                Cognome_Ragsoc = dr["Cognome_Ragsoc"] as string,
                Nome = dr["Nome"] as string,
                Saldo = Convert.ToDecimal(dr["Saldo"])
            }, "SELECT * FROM CartePrepagate WHERE Barcode = @p0", barcode);
            // Links are queried only when the card exists. A missing card returns null without a
            // second query.
            if (carta != null)
                carta.LinkCartePrepagate_Articoli = Righe(dr => new LinkCartePrepagate_Articoli
                {
                    Barcode = barcode,
                    CodiceArticolo = Convert.ToString(dr["CodiceArticolo"]),
                    TipoLegame = Convert.ToInt32(dr["TipoLegame"]),
                    Residuo = Convert.ToDouble(dr["Residuo"])
                }, "SELECT * FROM LinkCartePrepagate_Articoli WHERE Barcode = @p0 ORDER BY CodiceArticolo", barcode);
            return carta;
        }

        /// <summary>
        /// Legge la carta con gli articoli collegati e i loro residui. Non trovata: err = DATO_NON_VALIDO.
        /// </summary>
        public RisultatiDB LeggiCartaPrepagata(string barcode, ref CartePrepagate carta, ref IDMsg err)
        {
            // The same CartaCompleta is used by LeggiSaldiCartaPrepagata, so both see the card
            // with its links sorted by CodiceArticolo.
            return Leggi(() => CartaCompleta(barcode), ref carta, ref err, IDMsg.Formato_dati_errato);
        }

        /// <summary>
        /// Saldo della carta usata nello scontrino (tolto quanto pagato nello scontrino, che si scarica alla chiusura)
        /// e residui degli articoli collegati, per la stampa del riepilogo:
        /// chiave "codice descrizione", in giacenza i legami a quantità, in residuo quelli a valore.
        /// </summary>
        public RisultatiDB LeggiSaldiCartaPrepagata(CartaPrepagataSct carta, ref decimal saldo, ref Dictionary<string, decimal> giacenza,
            ref Dictionary<string, decimal> residuo, ref IDMsg err)
        {
            CartePrepagate letta = null;
            RisultatiDB ris = Leggi(() => CartaCompleta(carta.CodiceCarta), ref letta, ref err, IDMsg.Formato_dati_errato);
            // The outputs are touched only on OK. Otherwise saldo, giacenza and residuo keep
            // whatever the caller passed.
            if (ris == RisultatiDB.OK)
            {
                // The amount paid in this receipt is not yet debited in the table, so it is
                // subtracted here. Example: stored Saldo 50, ImportoPagato 12.50 gives 37.50.
                saldo = letta.Saldo - carta.ImportoPagato;
                // Clearing first means repeated calls do not accumulate entries. Both dictionaries
                // must therefore already exist.
                giacenza.Clear();
                residuo.Clear();
                foreach (LinkCartePrepagate_Articoli lnk in letta.LinkCartePrepagate_Articoli)
                {
                    // One article query per link, so a card with N links costs N extra reads.
                    Articoli art = Riga(LeggiRigaArticolo, "SELECT * FROM Articoli WHERE CodiceArticolo = @p0", lnk.CodiceArticolo);
                    // A link to an article that is not in Articoli still appears, keyed by its
                    // code twice. Example: "A1 A1".
                    string chiave = lnk.CodiceArticolo + " " + (art == null ? lnk.CodiceArticolo : art.AlfaArticolo);
                    // Only quantity links go to giacenza; every other TipoLegame goes to residuo.
                    // Residuo is a double cast to decimal. A repeated key overwrites the earlier
                    // value.
                    if (lnk.TipoLegame == (int)CartePrepagate.TipoLinkResiduo.Quantita)
                        giacenza[chiave] = (decimal)lnk.Residuo;
                    else
                        residuo[chiave] = (decimal)lnk.Residuo;
                }
            }
            return ris;
        }

        /// <summary>
        /// Toglie dal saldo della carta l'importo pagato.
        /// </summary>
        public RisultatiDB ScaricaSaldoPrepagata(string barcode, decimal importo, ref string msgErr)
        {
            return Scrivi(() =>
            {
                // Zero affected rows means the barcode is unknown. The exception raised inside the
                // Scrivi lambda is how that case leaves this method. Example: Saldo 20 and importo
                // 5 leaves 15.
                if (Esegui("UPDATE CartePrepagate SET Saldo = Saldo - @p1 WHERE Barcode = @p0", barcode, importo) == 0)
                    throw new InvalidOperationException("Carta prepagata non trovata: " + barcode);
            }, ref msgErr);
        }

        /// <summary>
        /// Toglie dai residui degli articoli collegati alla carta quanto pagato. Ogni voce è "codice|1|valore|quantità"
        /// (legame a quantità: scala la quantità) o "codice|0|valore|quantità" (legame a valore: scala il valore).
        /// </summary>
        public RisultatiDB ScaricaArticoliPrepagata(string barcode, IEnumerable<string> valori, ref string msgErr)
        {
            return Scrivi(() =>
            {
                // Each entry is split on '|' and needs at least four fields, or indexing throws.
                // Example: "A1|1|3.50|2" subtracts 2 from A1's quantity link, while "A1|0|3.50|2"
                // subtracts 3.50 from its non-quantity links.
                foreach (string[] v in valori.Select(s => s.Split('|')))
                {
                    // Any second field other than exactly "1" is treated as a value link.
                    bool aQuantita = v[1] == "1";
                    // Unlike ScaricaSaldoPrepagata, the affected-row count is not checked, so an
                    // unmatched article passes without error.
                    Esegui("UPDATE LinkCartePrepagate_Articoli SET Residuo = Residuo - @p2 WHERE Barcode = @p0 AND CodiceArticolo = @p1 AND " +
                        (aQuantita ? "TipoLegame = @p3" : "TipoLegame <> @p3"),
                        barcode, v[0], decimal.Parse(aQuantita ? v[3] : v[2]), (int)CartePrepagate.TipoLinkResiduo.Quantita);
                }
            }, ref msgErr);
        }

        #endregion

        #region Credito

        /// <summary>
        /// Credito residuo: somma dei movimenti di credito.
        /// </summary>
        public RisultatiDB LeggiCredito(ref decimal credito, ref string msgErr)
        {
            try
            {
                // IFNULL turns the SUM of an empty table (NULL) into 0, so no movements reads as
                // zero credit.
                credito = Convert.ToDecimal(Riga(dr => dr[0], "SELECT IFNULL(SUM(Importo), 0) FROM MovimentiCredito"));
                return RisultatiDB.OK;
            }
            catch (Exception ex)
            {
                // On error credito keeps the caller's value, and only the message is returned.
                msgErr = ex.Message;
                return RisultatiDB.Errore;
            }
        }

        /// <summary>
        /// Registra un movimento di credito: positivo il credito concesso, negativo quello recuperato.
        /// </summary>
        public RisultatiDB MemorizzaCredito(decimal importo, ref string msgErr)
        {
            // The sign is stored as given and LeggiCredito sums it. Example: +30 then −10 gives a
            // credit of 20. DataOra is local time.
            return Scrivi(() => Esegui("INSERT INTO MovimentiCredito (DataOra, Importo) VALUES (@p0, @p1)", DateTime.Now, importo), ref msgErr);
        }

        /// <summary>
        /// Azzera il credito cancellando i movimenti.
        /// </summary>
        public RisultatiDB AzzeraCredito(out string msgErr)
        {
            // msgErr is an out parameter, so it must be assigned before it can be handed to Scrivi
            // by ref.
            msgErr = string.Empty;
            return Scrivi(() => Esegui("DELETE FROM MovimentiCredito"), ref msgErr);
        }

        #endregion

        #region Palmari e casse secondarie

        /// <summary>
        /// Legge il palmare registrato. Non trovato: Errore con err = PalmareNonTrovato.
        /// </summary>
        public RisultatiDB LeggiPalmare(string idPalmare, ref Palmari palmare, ref IDMsg err)
        {
            // The code passed here is PalmareNonTrovato, as the summary states, rather than the
            // Formato_dati_errato used by the other reads.
            return Leggi(() => Riga(dr => new Palmari
            {
                IdPalmare = Convert.ToString(dr["IdPalmare"]),
                DataOraRegistrazione = Convert.ToDateTime(dr["DataOraRegistrazione"])
            }, "SELECT * FROM Palmari WHERE IdPalmare = @p0", idPalmare), ref palmare, ref err, IDMsg.PalmareNonTrovato);
        }

        public RisultatiDB MemorizzaPalmare(string idPalmare, ref string msgErr)
        {
            // The handheld is inserted with the current time. There is no existence check here, so
            // callers decide whether it is new.
            return Scrivi(() => Esegui("INSERT INTO Palmari (IdPalmare, DataOraRegistrazione) VALUES (@p0, @p1)", idPalmare, DateTime.Now), ref msgErr);
        }

        /// <summary>
        /// Legge la cassa secondaria dal numero di serie. Non registrata: Errore con err = SLAVE_NON_REGISTRATA.
        /// </summary>
        public RisultatiDB LeggiCassaSlave(string sn, ref Casse_SLAVE cassa, ref IDMsg err)
        {
            return Leggi(() => Riga(dr => new Casse_SLAVE
            {
                SN = Convert.ToString(dr["SN"]),
                ECRNumber = Convert.ToInt32(dr["ECRNumber"]),
                HostName = dr["HostName"] as string,
                PreferredIPForDataRecive = dr["PreferredIPForDataRecive"] as string,
                IpServer = dr["IpServer"] as string,
                DataOraRegistrazione = Convert.ToDateTime(dr["DataOraRegistrazione"]),
                DataOraUltimaModifica = Convert.ToDateTime(dr["DataOraUltimaModifica"])
            }, "SELECT * FROM Casse_SLAVE WHERE SN = @p0", sn), ref cassa, ref err, IDMsg.SLAVE_NON_REGISTRATA);
        }

        /// <summary>
        /// Scrive la cassa secondaria: nuova, o aggiorna quella con lo stesso numero di serie.
        /// </summary>
        public RisultatiDB MemorizzaCassa_SLAVE(Casse_SLAVE cassa, bool nuova, ref string msgErr)
        {
            // Both statements take the same seven parameters. The UPDATE ignores @p5, so
            // DataOraRegistrazione keeps its original value, and it matches the row by SN only.
            return Scrivi(() => Esegui(nuova
                ? "INSERT INTO Casse_SLAVE (SN, ECRNumber, HostName, PreferredIPForDataRecive, IpServer, DataOraRegistrazione, DataOraUltimaModifica) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)"
                : "UPDATE Casse_SLAVE SET ECRNumber = @p1, HostName = @p2, PreferredIPForDataRecive = @p3, IpServer = @p4, DataOraUltimaModifica = @p6 WHERE SN = @p0",
                cassa.SN, cassa.ECRNumber, cassa.HostName, cassa.PreferredIPForDataRecive, cassa.IpServer, cassa.DataOraRegistrazione, cassa.DataOraUltimaModifica), ref msgErr);
        }

        /// <summary>
        /// Primo numero di cassa non assegnato a una cassa secondaria, da 2 (la 1 è la principale).
        /// </summary>
        public RisultatiDB CercaPrimoNumeroCassaLibero(ref int ecrNumber, ref IDMsg err)
        {
            try
            {
                // All assigned numbers are loaded into a set so each candidate check is a lookup
                // rather than a query.
                HashSet<int> usati = new HashSet<int>(Righe(dr => Convert.ToInt32(dr[0]), "SELECT ECRNumber FROM Casse_SLAVE"));
                // The search starts at 2 and stops at the first gap. Example: used {2, 3, 5} gives
                // 4; an empty table gives 2. Numbers freed by deletions are reused.
                int n = 2;
                while (usati.Contains(n))
                    n++;
                ecrNumber = n;
                err = IDMsg.OK;
                return RisultatiDB.OK;
            }
            catch (Exception ex)
            {
                // The full exception text is logged, and the caller gets only ErroreGenerico.
                CommonElements.LogErrori(ex.ToString());
                err = IDMsg.ErroreGenerico;
                return RisultatiDB.Errore;
            }
        }

        /// <summary>
        /// Conta palmari e casse secondarie registrati; restituisce il totale (da confrontare con i terminali della licenza) o -1 in errore.
        /// </summary>
        public int ContatoreSlave(ref int numTerminali, ref int numCasse, ref string msgErr)
        {
            try
            {
                // If the second count fails, numTerminali has already been set while the method
                // returns −1.
                numTerminali = Convert.ToInt32(Riga(dr => dr[0], "SELECT count(*) FROM Palmari"));
                numCasse = Convert.ToInt32(Riga(dr => dr[0], "SELECT count(*) FROM Casse_SLAVE"));
                // Example: 3 handhelds and 2 secondary registers return 5.
                return numTerminali + numCasse;
            }
            catch (Exception ex)
            {
                msgErr = ex.Message;
                return -1;
            }
        }

        #endregion
    }
}
