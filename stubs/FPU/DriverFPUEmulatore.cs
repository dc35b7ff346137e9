// Sostituisce: la stampante fiscale. DriverFPUEmulatore è l'emulatore che il motore installa
// quando manca la licenza della stampante fiscale; DriverFPUSky è il modello che il motore
// riconosce per nome. Accanto al programma l'emulatore tiene:
//  - FPU_memoria.xml: la memoria fiscale (contatori di scontrini, fatture, note di credito e
//    chiusure, totali del giorno per aliquota IVA e per pagamento, gran totale, statistiche);
//  - FPU_giornale.txt: il giornale, a cui aggiunge ogni documento stampato.
// Ogni riga stampata va anche sulla console, prefissata con "FPU".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

namespace VisualRetail.DriverPeriferiche.FPU
{
    /// <summary>Memoria fiscale dell'emulatore, salvata in FPU_memoria.xml.</summary>
    public class MemoriaFiscale
    {
        public int UltimoScontrino;
        public int UltimaFattura;
        public int UltimaNotaDiCredito;
        public int UltimaChiusura;
        public decimal GranTotale;
        public string[] Intestazione = new string[0];
        /// <summary>Totali del giorno per aliquota IVA (Nome = aliquota).</summary>
        public List<Voce> Iva = new List<Voce>();
        /// <summary>Totali del giorno per pagamento, prelievo e versamento.</summary>
        public List<Voce> Pagamenti = new List<Voce>();
        /// <summary>Venduto per articolo, azzerato solo da AzzeraStatistiche.</summary>
        public List<Voce> Statistiche = new List<Voce>();

        public class Voce
        {
            [XmlAttribute] public string Nome;
            [XmlAttribute] public decimal Quantita;
            [XmlAttribute] public decimal Importo;
        }

        /// <summary>Somma quantità e importo alla voce col nome dato, creandola se manca.</summary>
        public static void Aggiungi(List<Voce> voci, string nome, decimal quantita, decimal importo)
        {
            Voce v = voci.FirstOrDefault(x => x.Nome == nome);
            if (v == null)
                voci.Add(v = new Voce { Nome = nome });
            v.Quantita += quantita;
            v.Importo += importo;
        }
    }

    /// <summary>Emulatore della stampante fiscale (nessuna stampante collegata).</summary>
    public class DriverFPUEmulatore : DriverFPU
    {
        private enum Documento { Nessuno, Scontrino, Fattura, NotaDiCredito, NonFiscale, Prelievo, Versamento }

        /// <summary>Comando non ammesso con il documento aperto (o senza documento).</summary>
        private const int ERR_DOCUMENTO = -1;
        private const int COLONNE = 40;
        private static readonly CultureInfo _it = CultureInfo.GetCultureInfo("it-IT");

        public static string FileMemoria { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FPU_memoria.xml"); } }
        public static string FileGiornale { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FPU_giornale.txt"); } }

        private readonly MemoriaFiscale _mem;
        private Documento _doc = Documento.Nessuno;
        // documento aperto
        private List<MemoriaFiscale.Voce> _iva, _pagamenti, _stat;
        private decimal _totale;
        private bool _totaleStampato;

        public DriverFPUEmulatore()
        {
            if (File.Exists(FileMemoria))
                using (var f = File.OpenRead(FileMemoria))
                    _mem = (MemoriaFiscale)new XmlSerializer(typeof(MemoriaFiscale)).Deserialize(f);
            else
                _mem = new MemoriaFiscale();
        }

        #region Caratteristiche
        public override int ColonneFPUSctFiscale { get { return COLONNE; } }
        public override int ColonneFPUSctNonFiscale { get { return COLONNE; } }
        public override int ColonneDPL { get { return 20; } }
        public override bool CanSaleZeroPluValue { get { return true; } }
        #endregion

        #region Servizio
        /// <summary>Annulla l'eventuale documento aperto.</summary>
        public override int Software_Reset(ref string errMsg)
        {
            if (_doc != Documento.Nessuno)
            {
                Stampa("*** DOCUMENTO ANNULLATO ***", new string('=', COLONNE));
                _doc = Documento.Nessuno;
            }
            return 0;
        }

        public override int StatusRequest(ref string errMsg)
        {
            return 0;
        }

        public override int InizializzaSettaggi(ref string errMsg)
        {
            return 0;
        }

        /// <summary>Programma le righe di intestazione stampate in testa a ogni documento.</summary>
        public override int ProgrammazioneRagioneSociale(string[] righe, ref string errMsg)
        {
            _mem.Intestazione = righe;
            Salva();
            return 0;
        }

        public override int LeggiDataOra(ref DateTime dataOra, ref string errMsg)
        {
            dataOra = DateTime.Now;
            return 0;
        }

        public override int AperturaCassetto(ref string errMsg)
        {
            Console.WriteLine("[FPU] apertura cassetto");
            return 0;
        }

        /// <summary>Scrive la riga 1 o 2 del display della stampante.</summary>
        public override int RigaCommentoDPL(string testo, int riga, out string errMsg)
        {
            errMsg = string.Empty;
            Console.WriteLine("[DPL FPU " + riga + "] " + testo.TrimEnd());
            return 0;
        }

        public override int NumeroUltimoScontrinoFiscale(ref int numero, ref string errMsg)
        {
            numero = _mem.UltimoScontrino;
            return 0;
        }

        public override int NumeroUltimoScontrinoFattura(ref int numero, ref string errMsg)
        {
            numero = _mem.UltimaFattura;
            return 0;
        }
        #endregion

        #region Documenti fiscali
        public override int InizioVendita(string[] note, ref string errMsg)
        {
            return Apri(Documento.Scontrino, "SCONTRINO FISCALE", note, ref errMsg);
        }

        public override int InizioFattura(string[] note, string partitaIva, string codiceFiscale, string ragioneSociale, string indirizzo, string cap, string citta, string provincia, string nazionalita, ref string errMsg)
        {
            int ris = Apri(Documento.Fattura, "FATTURA", note, ref errMsg);
            if (ris == 0)
                Stampa(ragioneSociale, indirizzo, cap + " " + citta + " " + provincia + " " + nazionalita,
                    "P.IVA " + partitaIva + " C.F. " + codiceFiscale, new string('-', COLONNE));
            return ris;
        }

        public override int InizioNotaDiCredito(ref string errMsg)
        {
            return Apri(Documento.NotaDiCredito, "NOTA DI CREDITO", null, ref errMsg);
        }

        /// <summary>Riga di vendita (importo della riga); senza documento aperto apre uno scontrino.</summary>
        public override int Vendita(string descrizione, decimal importo, decimal aliquota, ref string errMsg)
        {
            if (_doc == Documento.Nessuno)
                InizioVendita(null, ref errMsg);
            if (!Verifica(ref errMsg, Documento.Scontrino, Documento.Fattura))
                return ERR_DOCUMENTO;
            RigaVenduta(descrizione, importo, aliquota);
            return 0;
        }

        public override int ResoMerce(string descrizione, decimal importo, decimal aliquota, ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.Scontrino, Documento.Fattura))
                return ERR_DOCUMENTO;
            RigaVenduta(descrizione, -importo, aliquota);
            return 0;
        }

        public override int ItemNotaDiCredito(string descrizione, decimal importo, decimal aliquota, ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.NotaDiCredito))
                return ERR_DOCUMENTO;
            RigaVenduta(descrizione, importo, aliquota);
            return 0;
        }

        /// <summary>Sconto sull'aliquota data; con aliquota 0 sul subtotale, ripartito fra le aliquote.</summary>
        public override int Sconto(string descrizione, decimal importo, decimal aliquota, ref string errMsg)
        {
            return Variazione(descrizione, -importo, aliquota, ref errMsg);
        }

        public override int Maggiorazione(string descrizione, decimal importo, decimal aliquota, ref string errMsg)
        {
            return Variazione(descrizione, importo, aliquota, ref errMsg);
        }

        public override int DatiScontrinoParlante(string partitaIva, string codiceFiscale, ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.Scontrino))
                return ERR_DOCUMENTO;
            Stampa("CLIENTE P.IVA " + partitaIva + " C.F. " + codiceFiscale);
            return 0;
        }

        /// <summary>Riga di commento in un documento aperto.</summary>
        public override int RigaCommento(string riga, ref string errMsg)
        {
            if (_doc == Documento.Nessuno)
            {
                errMsg = "Nessun documento aperto";
                return ERR_DOCUMENTO;
            }
            Stampa(Righe(riga));
            return 0;
        }

        /// <summary>Pagamento; il primo stampa il totale.</summary>
        public override int Pagamento(TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.Scontrino, Documento.Fattura, Documento.NotaDiCredito))
                return ERR_DOCUMENTO;
            StampaTotale();
            importo = Centesimi(importo);
            MemoriaFiscale.Aggiungi(_pagamenti, tipo.ToString(), 1, importo);
            Stampa(Riga(string.IsNullOrEmpty(descrizione) ? tipo.ToString() : descrizione, importo));
            return 0;
        }

        /// <summary>
        /// Chiude il documento fiscale: quanto non pagato si intende in contanti, il resto si dà in
        /// contanti; aggiorna contatori e totali del giorno nella memoria fiscale.
        /// </summary>
        public override int ChiusuraScontrino(ref string errMsg)
        {
            if (_doc == Documento.Nessuno)
                return 0;
            if (!Verifica(ref errMsg, Documento.Scontrino, Documento.Fattura, Documento.NotaDiCredito))
                return ERR_DOCUMENTO;
            StampaTotale();
            decimal pagato = _pagamenti.Sum(p => p.Importo);
            if (pagato < _totale)
            {
                MemoriaFiscale.Aggiungi(_pagamenti, TipoPagamento.CONTANTI.ToString(), 1, _totale - pagato);
                Stampa(Riga(TipoPagamento.CONTANTI.ToString(), _totale - pagato));
            }
            else if (pagato > _totale)
            {
                MemoriaFiscale.Aggiungi(_pagamenti, TipoPagamento.CONTANTI.ToString(), 0, _totale - pagato);
                Stampa(Riga("RESTO", pagato - _totale));
            }
            int segno = 1;
            string numero;
            if (_doc == Documento.Scontrino)
                numero = "SCONTRINO N. " + (_mem.UltimaChiusura + 1).ToString("0000") + "-" + (++_mem.UltimoScontrino).ToString("0000");
            else if (_doc == Documento.Fattura)
                numero = "FATTURA N. " + ++_mem.UltimaFattura;
            else
            {
                numero = "NOTA DI CREDITO N. " + ++_mem.UltimaNotaDiCredito;
                segno = -1;
            }
            foreach (var v in _iva)
                MemoriaFiscale.Aggiungi(_mem.Iva, v.Nome, 0, segno * v.Importo);
            foreach (var v in _pagamenti)
                MemoriaFiscale.Aggiungi(_mem.Pagamenti, v.Nome, v.Quantita, segno * v.Importo);
            foreach (var v in _stat)
                MemoriaFiscale.Aggiungi(_mem.Statistiche, v.Nome, segno * v.Quantita, segno * v.Importo);
            _mem.GranTotale += segno * _totale;
            Chiudi(numero);
            return 0;
        }
        #endregion

        #region Prelievi e versamenti
        public override int BeginCashOut(ref string errMsg)
        {
            return Apri(Documento.Prelievo, "PRELIEVO", null, ref errMsg);
        }

        public override int Prelievo(TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg)
        {
            return Movimento(Documento.Prelievo, tipo, descrizione, importo, ref errMsg);
        }

        public override int EndCashOut(ref string errMsg)
        {
            return ChiudiMovimento(Documento.Prelievo, ref errMsg);
        }

        public override int BeginCashIN(ref string errMsg)
        {
            return Apri(Documento.Versamento, "VERSAMENTO", null, ref errMsg);
        }

        public override int Versamento(TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg)
        {
            return Movimento(Documento.Versamento, tipo, descrizione, importo, ref errMsg);
        }

        public override int EndCashIN(ref string errMsg)
        {
            return ChiudiMovimento(Documento.Versamento, ref errMsg);
        }

        private int Movimento(Documento doc, TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg)
        {
            if (!Verifica(ref errMsg, doc))
                return ERR_DOCUMENTO;
            MemoriaFiscale.Aggiungi(_pagamenti, doc.ToString().ToUpper() + " " + tipo, 1, importo);
            Stampa(Riga(string.IsNullOrEmpty(descrizione) ? tipo.ToString() : descrizione, importo));
            return 0;
        }

        private int ChiudiMovimento(Documento doc, ref string errMsg)
        {
            if (_doc == Documento.Nessuno)
                return 0;
            if (!Verifica(ref errMsg, doc))
                return ERR_DOCUMENTO;
            foreach (var v in _pagamenti)
                MemoriaFiscale.Aggiungi(_mem.Pagamenti, v.Nome, v.Quantita, v.Importo);
            Chiudi(null);
            return 0;
        }
        #endregion

        #region Documenti non fiscali
        public override int AperturaDocumentoNonFiscale(ref string errMsg)
        {
            return Apri(Documento.NonFiscale, "DOCUMENTO NON FISCALE", null, ref errMsg);
        }

        public override int RigaSctNonFiscale(string riga, ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.NonFiscale))
                return ERR_DOCUMENTO;
            Stampa(Righe(riga));
            return 0;
        }

        public override int ChiusuraDocumentoNonFiscale(ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.NonFiscale))
                return ERR_DOCUMENTO;
            Chiudi(null);
            return 0;
        }
        #endregion

        #region Rapporti
        /// <summary>Lettura giornaliera (rapporto X): i totali del giorno, senza azzerarli.</summary>
        public override int LetturaGiornaliera(out string errMsg)
        {
            errMsg = string.Empty;
            if (!Verifica(ref errMsg))
                return ERR_DOCUMENTO;
            Rapporto("LETTURA GIORNALIERA");
            return 0;
        }

        /// <summary>Chiusura giornaliera (rapporto Z): stampa i totali del giorno e li azzera.</summary>
        public override int ChiusuraGiornaliera(bool azzeraStatistiche, out string errMsg)
        {
            errMsg = string.Empty;
            if (!Verifica(ref errMsg))
                return ERR_DOCUMENTO;
            _mem.UltimaChiusura++;
            Rapporto("CHIUSURA GIORNALIERA N. " + _mem.UltimaChiusura);
            _mem.UltimoScontrino = 0;
            _mem.Iva.Clear();
            _mem.Pagamenti.Clear();
            if (azzeraStatistiche)
                _mem.Statistiche.Clear();
            Salva();
            return 0;
        }

        public override int StampaStatistiche(out string errMsg)
        {
            return Statistiche(false, out errMsg);
        }

        /// <summary>Stampa le statistiche e le azzera.</summary>
        public override int AzzeraStatistiche(TagClearStats modo, out string errMsg)
        {
            return Statistiche(true, out errMsg);
        }

        private int Statistiche(bool azzera, out string errMsg)
        {
            errMsg = string.Empty;
            if (!Verifica(ref errMsg))
                return ERR_DOCUMENTO;
            Intestazione("STATISTICHE ARTICOLI");
            foreach (var v in _mem.Statistiche)
                Stampa(Riga(v.Quantita.ToString("0.###", _it) + " x " + v.Nome, v.Importo));
            if (azzera)
            {
                _mem.Statistiche.Clear();
                Stampa("STATISTICHE AZZERATE");
            }
            Chiudi(null);
            return 0;
        }

        private void Rapporto(string titolo)
        {
            Intestazione(titolo);
            Stampa(Riga("SCONTRINI EMESSI", _mem.UltimoScontrino.ToString()), new string('-', COLONNE));
            foreach (var v in _mem.Iva)
            {
                decimal aliquota = decimal.Parse(v.Nome, CultureInfo.InvariantCulture);
                Stampa(Riga("IVA " + aliquota.ToString("0.##", _it) + "%", v.Importo),
                    Riga("   DI CUI IMPOSTA", Math.Round(v.Importo * aliquota / (100 + aliquota), 2)));
            }
            Stampa(Riga("TOTALE GIORNALIERO", _mem.Iva.Sum(v => v.Importo)), new string('-', COLONNE));
            foreach (var v in _mem.Pagamenti)
                Stampa(Riga(v.Nome, v.Importo));
            Stampa(new string('-', COLONNE), Riga("GRAN TOTALE", _mem.GranTotale));
            Chiudi(null);
        }
        #endregion

        #region Stampa e documento aperto
        private int Apri(Documento doc, string titolo, string[] note, ref string errMsg)
        {
            if (!Verifica(ref errMsg))
                return ERR_DOCUMENTO;
            Intestazione(titolo);
            if (note != null)
                Stampa(note);
            if (note != null && note.Length > 0)
                Stampa(new string('-', COLONNE));
            _doc = doc;
            _iva = new List<MemoriaFiscale.Voce>();
            _pagamenti = new List<MemoriaFiscale.Voce>();
            _stat = new List<MemoriaFiscale.Voce>();
            _totale = 0;
            _totaleStampato = false;
            return 0;
        }

        /// <summary>Chiude il documento aperto: data, ora, numero; salva la memoria fiscale.</summary>
        private void Chiudi(string numero)
        {
            Stampa(DateTime.Now.ToString("dd/MM/yyyy HH:mm", _it) + (numero == null ? "" : "  " + numero), new string('=', COLONNE), "");
            _doc = Documento.Nessuno;
            Salva();
        }

        /// <summary>Vero se il documento aperto è uno di quelli ammessi (nessuno se non ne è dato nessuno).</summary>
        private bool Verifica(ref string errMsg, params Documento[] ammessi)
        {
            if (ammessi.Length == 0 ? _doc == Documento.Nessuno : ammessi.Contains(_doc))
                return true;
            errMsg = _doc == Documento.Nessuno ? "Nessun documento aperto" : "Comando non ammesso: documento " + _doc + " aperto";
            return false;
        }

        private void RigaVenduta(string descrizione, decimal importo, decimal aliquota)
        {
            importo = Centesimi(importo);
            string nome = descrizione.Trim();
            decimal quantita = 1;
            Match m = Regex.Match(nome, @"^(\d+) x (.+)$");
            if (m.Success)
            {
                quantita = decimal.Parse(m.Groups[1].Value);
                nome = m.Groups[2].Value;
            }
            MemoriaFiscale.Aggiungi(_iva, aliquota.ToString(CultureInfo.InvariantCulture), 0, importo);
            MemoriaFiscale.Aggiungi(_stat, nome, importo < 0 ? -quantita : quantita, importo);
            _totale += importo;
            Stampa(Riga((importo < 0 ? "RESO " : "") + descrizione + " " + aliquota.ToString("0.##", _it) + "%", importo));
        }

        private int Variazione(string descrizione, decimal importo, decimal aliquota, ref string errMsg)
        {
            if (!Verifica(ref errMsg, Documento.Scontrino, Documento.Fattura, Documento.NotaDiCredito))
                return ERR_DOCUMENTO;
            importo = Centesimi(importo);
            decimal imponibile = _iva.Sum(v => v.Importo);
            if (aliquota != 0 || imponibile == 0)
                MemoriaFiscale.Aggiungi(_iva, aliquota.ToString(CultureInfo.InvariantCulture), 0, importo);
            else
            {
                decimal daRipartire = importo;
                for (int i = 0; i < _iva.Count; i++)
                {
                    decimal quota = i == _iva.Count - 1 ? daRipartire : Math.Round(importo * _iva[i].Importo / imponibile, 2);
                    _iva[i].Importo += quota;
                    daRipartire -= quota;
                }
            }
            _totale += importo;
            Stampa(Riga(descrizione, importo));
            return 0;
        }

        private void StampaTotale()
        {
            if (!_totaleStampato)
                Stampa(new string('-', COLONNE), Riga("TOTALE EURO", _totale));
            _totaleStampato = true;
        }

        private void Intestazione(string titolo)
        {
            Stampa(new string('=', COLONNE));
            Stampa(_mem.Intestazione.Select(r => Centra(r.Trim())).ToArray());
            Stampa(Centra(titolo));
        }

        private static string Centra(string testo)
        {
            return testo.PadLeft((COLONNE + testo.Length) / 2);
        }

        /// <summary>L'importo in centesimi, come lo stampa Riga: quello che si somma è quello stampato.</summary>
        private static decimal Centesimi(decimal importo)
        {
            return Math.Round(importo, 2, MidpointRounding.AwayFromZero);
        }

        /// <summary>Descrizione a sinistra, importo a destra.</summary>
        private static string Riga(string descrizione, decimal importo)
        {
            return Riga(descrizione, importo.ToString("N2", _it));
        }

        private static string Riga(string descrizione, string imp)
        {
            int spazio = COLONNE - imp.Length - 1;
            if (descrizione.Length > spazio)
                descrizione = descrizione.Substring(0, spazio);
            return descrizione.PadRight(spazio) + " " + imp;
        }

        /// <summary>Le righe di un testo che può contenere a capo.</summary>
        private static string[] Righe(string testo)
        {
            return testo.TrimEnd('\r', '\n').Split('\n').Select(r => r.TrimEnd('\r')).ToArray();
        }

        /// <summary>Stampa le righe: sulla console e in coda al giornale.</summary>
        private static void Stampa(params string[] righe)
        {
            foreach (string r in righe)
                Console.WriteLine("[FPU] " + r);
            File.AppendAllLines(FileGiornale, righe, new UTF8Encoding(false));
        }

        private void Salva()
        {
            using (var f = File.Create(FileMemoria))
                new XmlSerializer(typeof(MemoriaFiscale)).Serialize(f, _mem);
        }
        #endregion
    }

    /// <summary>Stampante fiscale modello Sky: come l'emulatore, più l'intestazione della fattura.</summary>
    public class DriverFPUSky : DriverFPUEmulatore
    {
        /// <summary>Stampa i dati del cliente della fattura, prima dei pagamenti.</summary>
        public int IntestazioneFattura(string[] note, string partitaIva, string codiceFiscale, string ragioneSociale, string indirizzo, string cap, string citta, string provincia, string nazionalita, ref string errMsg)
        {
            int ris = 0;
            foreach (string r in note.Concat(new[] { ragioneSociale, indirizzo, cap + " " + citta + " " + provincia, "P.IVA " + partitaIva + " C.F. " + codiceFiscale }))
                if (ris == 0)
                    ris = RigaCommento(r, ref errMsg);
            return ris;
        }
    }
}
