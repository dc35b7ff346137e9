using System;
using System.IO;
using System.Linq;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Il server dei palmari e delle casse slave (porta 4444) della cassa master: un piccolo client
    /// fa il palmare, una seconda cassa (l'esempio) fa la slave.
    /// </summary>
    [Collection("Database")]
    public class ReteTests
    {
        private static string Comanda(string terminale, int tavolo, params string[] codiciQta)
        {
            string articoli = string.Concat(codiciQta.Select(a => "<Articolo><Codice>" + a.Split(':')[0] + "</Codice><Alfa>" + a.Split(':')[2] + "</Alfa><Qta>" + a.Split(':')[1] + "</Qta></Articolo>"));
            return "<comanda><info><idTerminale>" + terminale + "</idTerminale><sala>0</sala><tavolo>" + tavolo + "</tavolo><coperti>2</coperti><operatore><AlfaOperatore>MARIO</AlfaOperatore></operatore></info><ElencoArticoli>" + articoli + "</ElencoArticoli></comanda>";
        }

        [Fact]
        public void PalmareRegistraOrdinaChiedeContoERiceveDati()
        {
            CassaMaster m = CassaMaster.Avviata;
            // registrazione: senza licenza ristorante il master la rifiuta; il terminale lo registra l'amministratore
            Assert.Equal("LICENZA RISTORANTE NON ATTIVA", CassaMaster.Invia(95, "PALM01"));
            m.Sql("INSERT OR REPLACE INTO Palmari (IdPalmare, DataOraRegistrazione) VALUES (@p0, @p1)", "PALM01", DateTime.Now.ToString("s"));

            Assert.Equal("Terminale non trovato", CassaMaster.Invia(97, Comanda("PALM99", 7, "100:2:PANE")));
            Assert.Equal("OK", CassaMaster.Invia(97, Comanda("PALM01", 7, "100:2:PANE", "101:1:ACQUA")));
            Assert.True(File.Exists(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T7.occupato.xml")));
            // comande in cucina (prefincata) e al bar
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("[CDP 127.0.0.1:9101] 2 x PANE") && m.Uscita.Contains("[CDP 127.0.0.1:9102] 1 x ACQUA")), m.Uscita);

            Assert.Contains("<Alfa>ACQUA</Alfa>", CassaMaster.Invia(94, "<richiestaconto><sala>0</sala><tavolo>7</tavolo></richiestaconto>"));
            Assert.Contains("<Numero>7</Numero>\n      <Stato>" + (int)StruttureDati.SituazioneTavolo.OCCUPATO, CassaMaster.Invia(98, "0:7;0:8").Replace("\r", ""));
            Assert.Contains("<Alfa>PANE</Alfa>", CassaMaster.Invia(99, "PALM01"));
            Assert.Equal("OK", CassaMaster.Invia(96, "<richiestaconto><sala>0</sala><tavolo>7</tavolo></richiestaconto>"));
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("[TOUCH] BAR 8: APRI")));

            // alla cassa: il tavolo richiamato e pagato
            m.Tasti("TslCifra_7", "TslGestTavolo", "TslContanti");
            Assert.Contains("  2 x PANE 10%                      5,00", m.Cassa.Giornale);
            Assert.False(File.Exists(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T7.occupato.xml")));
        }
    }
}
