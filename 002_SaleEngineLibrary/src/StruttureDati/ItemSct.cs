using System;
using System.Xml.Serialization;

namespace StruttureDati
{
    /// <summary>
    /// Riga dello scontrino: base di tutti i tipi di riga. Tipo è il nome della classe concreta,
    /// su cui il motore smista le righe ("ArticoloSct", "PagamentoSct", ...).
    /// Gli XmlInclude permettono di salvare in XML la lista delle righe con i loro sottotipi.
    /// </summary>
    [XmlInclude(typeof(HeaderSct)), XmlInclude(typeof(TrailerSct)), XmlInclude(typeof(ArticoloSct)),
     XmlInclude(typeof(ResomerceSct)), XmlInclude(typeof(VuotoSct)), XmlInclude(typeof(VarianteArtSct)),
     XmlInclude(typeof(ScontoSct)), XmlInclude(typeof(MaggiorazioneSct)), XmlInclude(typeof(SubTotaleSct)),
     XmlInclude(typeof(PagamentoSct)), XmlInclude(typeof(MovimentoCassettoSct)), XmlInclude(typeof(ClienteSct)),
     XmlInclude(typeof(CartaPrepagataSct)), XmlInclude(typeof(NoteFineScontrino)), XmlInclude(typeof(RichiamoSct)),
     XmlInclude(typeof(RiferimentoASct)), XmlInclude(typeof(ContoAllaRomana)), XmlInclude(typeof(CommentoUnioneTavoliSct)),
     XmlInclude(typeof(SospensioneSct)), XmlInclude(typeof(PrecontoSct)), XmlInclude(typeof(WarningArtSct))]
    public class ItemSct
    {
        /// <summary>
        /// Una riga nuova è valida finché non viene stornata o annullata.
        /// </summary>
        public ItemSct()
        {
            Validita = FlagValidita.Valido;
        }

        /// <summary>
        /// Numero della riga nello scontrino; la testata è la riga 1.
        /// </summary>
        public int ProgressivoNelloScontrino { get; set; }
        public DateTime DataOraVendita { get; set; }
        public FlagValidita Validita { get; set; }
        /// <summary>
        /// Falso finché la riga non è stata mostrata sui display.
        /// </summary>
        public bool Visualizzato { get; set; }
        /// <summary>
        /// Vero quando la riga è già stata mandata alla stampante.
        /// </summary>
        public bool Stampato { get; set; }

        /// <summary>
        /// Nome della classe concreta della riga.
        /// </summary>
        public string Tipo
        {
            get { return GetType().Name; }
        }
    }
}
