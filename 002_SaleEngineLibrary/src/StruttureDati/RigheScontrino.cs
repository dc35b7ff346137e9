using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using CommonLibrary;

namespace StruttureDati
{
    #region Testata e chiusura

    /// <summary>
    /// Testata dello scontrino: apre la transazione (vendita, prelievo, versamento, ...).
    /// </summary>
    public class HeaderSct : ItemSct
    {
        public string Cassa { get; set; }
        public string CodiceOperatore { get; set; }
        public string DescrizioneOperatore { get; set; }
        public string Negozio { get; set; }
        public string MFFpu { get; set; }
        /// <summary>
        /// Numero fiscale dello scontrino (ultimo numero della stampante + 1).
        /// </summary>
        public int NumeroScontrino { get; set; }
        /// <summary>
        /// Numero dello scontrino nell'archivio di lavoro del giorno.
        /// </summary>
        public int NumeroScontrinoProgressivo { get; set; }
        public TipoTransazione TipologiaTransazione { get; set; }
    }

    /// <summary>
    /// Chiusura dello scontrino: totale, pagato e resto.
    /// </summary>
    public class TrailerSct : ItemSct
    {
        public decimal TotalePagato { get; set; }
        public decimal TotaleTransazione { get; set; }
        public decimal Resto { get; set; }
    }

    #endregion

    #region Vendita

    /// <summary>
    /// Riga di vendita. Per lo storno il motore costruisce una riga nuova e la ritrova con
    /// Contains: due righe sono uguali se hanno stesso tipo, codice, quantità, prezzo finale e
    /// validità (progressivo e ora non contano).
    /// </summary>
    public class ArticoloSct : ItemSct
    {
        public ArticoloSct()
        {
            LinkedItem = new List<int>();
        }

        public string CodiceArticolo { get; set; }
        public string CodiceProdotto { get; set; }
        public string DescrizioneArticolo { get; set; }
        public string CodiceReparto { get; set; }
        public string DescrizioneReparto { get; set; }
        public decimal AliquotaIva { get; set; }
        public string DescrizioneAliquota { get; set; }
        public string UM { get; set; }
        public decimal QuantitaVenduta { get; set; }
        public decimal PrezzoLordoUnitario { get; set; }
        public decimal PrezzoFinale { get; set; }
        public bool PrezzoImpostatoManualmente { get; set; }
        public decimal PercentualeScontoManuale { get; set; }
        public bool VendutoDaTastiera { get; set; }
        public bool VendutoDaListino { get; set; }
        public bool BattutaAReparto { get; set; }
        public TipologieArticoli TipoPlu { get; set; }
        public bool GestisciVarianti { get; set; }
        public bool ScaricoMagazino { get; set; }
        /// <summary>
        /// Progressivi delle righe legate all'articolo (varianti, vuoti, sconti, maggiorazioni).
        /// </summary>
        public List<int> LinkedItem { get; set; }

        public override bool Equals(object obj)
        {
            ArticoloSct a = obj as ArticoloSct;
            return a != null && a.GetType() == GetType() && a.CodiceArticolo == CodiceArticolo
                && a.QuantitaVenduta == QuantitaVenduta && a.PrezzoFinale == PrezzoFinale && a.Validita == Validita;
        }

        public override int GetHashCode()
        {
            return (CodiceArticolo ?? string.Empty).GetHashCode() ^ QuantitaVenduta.GetHashCode() ^ PrezzoFinale.GetHashCode();
        }
    }

    /// <summary>
    /// Reso merce: si sottrae dal totale.
    /// </summary>
    public class ResomerceSct : ArticoloSct
    {
    }

    /// <summary>
    /// Vuoto a rendere legato a un articolo (o a un reso, e allora si sottrae).
    /// </summary>
    public class VuotoSct : ItemSct
    {
        public string CodiceVuoto { get; set; }
        public string DescrizioneVuoto { get; set; }
        public decimal Quantita { get; set; }
        public decimal ValoreUnitario { get; set; }

        public decimal ValoreFinale
        {
            get { return Quantita * ValoreUnitario; }
        }
    }

    /// <summary>
    /// Variante dell'ultimo articolo; il suo modificatore è già sommato al prezzo dell'articolo.
    /// </summary>
    public class VarianteArtSct : ItemSct
    {
        public string CodiceVariante { get; set; }
        public string DescrizioneVariante { get; set; }
        public decimal ModificatorePrezzo { get; set; }
    }

    /// <summary>
    /// Sconto (importo positivo, si sottrae dal totale).
    /// </summary>
    public class ScontoSct : ItemSct
    {
        public string CodiceSconto { get; set; }
        public TipologiaSconto TipoSconto { get; set; }
        public string DescrizioneSconto { get; set; }
        public decimal TotaleSconto { get; set; }
        public int NumeroScatti { get; set; }
    }

    public class MaggiorazioneSct : ItemSct
    {
        public string CodiceMaggiorazione { get; set; }
        public TipologiaSconto TipoMaggiorazione { get; set; }
        public string DescrizioneMaggiorazione { get; set; }
        public decimal TotaleMaggiorazione { get; set; }
        public int NumeroScatti { get; set; }
    }

    public class SubTotaleSct : ItemSct
    {
        public decimal SubTotaleTransazione { get; set; }
    }

    /// <summary>
    /// Avviso di scorta bassa: uno per codice articolo (l'uguaglianza guarda solo il codice).
    /// </summary>
    public class WarningArtSct : ItemSct
    {
        public string CodiceArticolo { get; set; }
        public string CodiceProdotto { get; set; }
        public IDMsg idmsg { get; set; }

        public override bool Equals(object obj)
        {
            WarningArtSct w = obj as WarningArtSct;
            return w != null && w.CodiceArticolo == CodiceArticolo;
        }

        public override int GetHashCode()
        {
            return (CodiceArticolo ?? string.Empty).GetHashCode();
        }
    }

    #endregion

    #region Pagamenti e cassetto

    /// <summary>
    /// Pagamento. Per lo storno il motore lo ritrova con Contains: uguale se stesso tipo,
    /// codice, importo e validità.
    /// </summary>
    public class PagamentoSct : ItemSct
    {
        public PagamentoSct()
        {
            LinkedItem = new List<int>();
        }

        public string CodicePagamento { get; set; }
        public string DescrizionePagamento { get; set; }
        public TipologiaPagamento TipoPagamento { get; set; }
        public decimal AmmontarePagamento { get; set; }
        public List<int> LinkedItem { get; set; }

        public override bool Equals(object obj)
        {
            PagamentoSct p = obj as PagamentoSct;
            return p != null && p.GetType() == GetType() && p.CodicePagamento == CodicePagamento
                && p.AmmontarePagamento == AmmontarePagamento && p.Validita == Validita;
        }

        public override int GetHashCode()
        {
            return (CodicePagamento ?? string.Empty).GetHashCode() ^ AmmontarePagamento.GetHashCode();
        }
    }

    /// <summary>
    /// Movimento del cassetto (prelievo, versamento, causale) con la forma di pagamento usata.
    /// </summary>
    public class MovimentoCassettoSct : PagamentoSct
    {
        public string Causale { get; set; }
        public string DescrizioneCausale { get; set; }
        public TipologiaMCC TipoMCC { get; set; }
    }

    /// <summary>
    /// Utilizzo di una carta prepagata. ElencoArticoli: "codice|1|valore|quantità" per i legami
    /// a quantità, "codice|0|valore|quantità" per quelli a valore.
    /// </summary>
    public class CartaPrepagataSct : ItemSct
    {
        public CartaPrepagataSct()
        {
            ElencoArticoli = new List<string>();
        }

        public string CodiceCarta { get; set; }
        public decimal ImportoPagato { get; set; }
        public string RagSocTitolare { get; set; }
        /// <summary>
        /// 0 = carta a saldo, 1 = carta legata ad articoli.
        /// </summary>
        public int TipologiaCarta { get; set; }
        public List<string> ElencoArticoli { get; set; }

        /// <summary>
        /// Righe di ElencoArticoli da scalare sulla carta legata ad articoli.
        /// </summary>
        [XmlIgnore]
        public IEnumerable<string> ValoriPerScaricoArticoli
        {
            get { return ElencoArticoli; }
        }
    }

    #endregion

    #region Cliente e documenti collegati

    /// <summary>
    /// Dati fiscali del cliente (scontrino parlante o fattura).
    /// </summary>
    public class ClienteSct : ItemSct
    {
        public ClienteSct()
        {
            Codice = RagSoc = PartitaIVA = CodiceFiscale = Indirizzo = CAP = Citta = Provincia = Nazionalita = string.Empty;
        }

        public string Codice { get; set; }
        public string RagSoc { get; set; }
        public string PartitaIVA { get; set; }
        public string CodiceFiscale { get; set; }
        public string Indirizzo { get; set; }
        public string CAP { get; set; }
        public string Citta { get; set; }
        public string Provincia { get; set; }
        public string Nazionalita { get; set; }
        /// <summary>
        /// Lo scontrino va conservato per la fattura di fine mese.
        /// </summary>
        public bool SalvaScontrino { get; set; }

        /// <summary>
        /// Si può fatturare: ragione sociale, partita IVA o codice fiscale, indirizzo e città.
        /// </summary>
        public bool CanFattura
        {
            get
            {
                return !string.IsNullOrEmpty(RagSoc) && CanScontrinoParlante
                    && !string.IsNullOrEmpty(Indirizzo) && !string.IsNullOrEmpty(Citta);
            }
        }

        /// <summary>
        /// Lo scontrino può riportare partita IVA o codice fiscale.
        /// </summary>
        public bool CanScontrinoParlante
        {
            get { return !string.IsNullOrEmpty(PartitaIVA) || !string.IsNullOrEmpty(CodiceFiscale); }
        }
    }

    /// <summary>
    /// Riferimento a uno scontrino precedente (fattura di fine mese): numero e data.
    /// </summary>
    public class RiferimentoASct : ItemSct
    {
        public RiferimentoASct()
        {
        }

        public RiferimentoASct(HeaderSct header)
        {
            NumeroScontrino = header.NumeroScontrino;
            DataOraVendita = header.DataOraVendita;
        }

        public int NumeroScontrino { get; set; }
    }

    /// <summary>
    /// Note stampate in testa allo scontrino fiscale.
    /// </summary>
    public class NoteFineScontrino : ItemSct
    {
        public NoteFineScontrino()
        {
            Testo = new List<string>();
        }

        public List<string> Testo { get; set; }
    }

    #endregion

    #region Tavoli e conti

    /// <summary>
    /// Sospensione (parcheggio) dello scontrino, ad esempio "SALA: 1 TAVOLO:5".
    /// </summary>
    public class SospensioneSct : ItemSct
    {
        public string Motivazione { get; set; }
        public string Cassa { get; set; }
        public string Operatore { get; set; }
    }

    /// <summary>
    /// Richiamo di uno scontrino sospeso, con la motivazione.
    /// </summary>
    public class RichiamoSct : ItemSct
    {
        public string Motivazione { get; set; }
    }

    /// <summary>
    /// Preconto stampato, con quanto restava da pagare.
    /// </summary>
    public class PrecontoSct : ItemSct
    {
        public decimal RimanenzaTransazione { get; set; }
    }

    /// <summary>
    /// Divisione del conto in parti uguali.
    /// </summary>
    public class ContoAllaRomana : ItemSct
    {
        public int Divisore { get; set; }
    }

    /// <summary>
    /// Commento dei tavoli uniti, una riga per tavolo.
    /// </summary>
    public class CommentoUnioneTavoliSct : ItemSct
    {
        public CommentoUnioneTavoliSct()
        {
            Righa = new List<string>();
        }

        public List<string> Righa { get; set; }
    }

    #endregion
}
