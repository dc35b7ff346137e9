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
            string articoli = string.Concat(codiciQta.Select(a => "<Articolo><Codice>" + a.Split(':')[0] + "</Codice><Alfa>X</Alfa><Qta>" + a.Split(':')[1] + "</Qta><Iva>1000</Iva><Prezzo>300</Prezzo></Articolo>"));
            return "<comanda><info><idTerminale>" + terminale + "</idTerminale><sala>0</sala><tavolo>" + tavolo + "</tavolo><coperti>2</coperti><operatore><AlfaOperatore>MARIO</AlfaOperatore></operatore></info><ElencoArticoli>" + articoli + "</ElencoArticoli></comanda>";
        }

        [Fact]
        public void PalmareRegistraOrdinaChiedeContoEDati()
        {
            CassaMaster m = CassaMaster.Avviata;
            // registrazione: senza licenza ristorante il master la rifiuta; il terminale lo registra l'amministratore
            Assert.Equal("LICENZA RISTORANTE NON ATTIVA", CassaMaster.Invia(95, "PALM01"));
            m.Sql("DELETE FROM Palmari");
            m.Sql("INSERT INTO Palmari (IdPalmare, DataOraRegistrazione) VALUES (@p0, @p1)", "PALM01", DateTime.Now.ToString("s"));

            m.Sql("DELETE FROM CentriDiProduzione");
            m.Sql("INSERT INTO CentriDiProduzione (Codice, Descrizione, IndirizzoIP, PortaTCP, NumCopie) VALUES ('1', 'CUCINA', '127.0.0.1', 9101, 1), ('2', 'BAR', '127.0.0.1', 9102, 1)");
            m.Sql("UPDATE Reparti SET CodiceCProd = CASE CodiceReparto WHEN '1' THEN '1' ELSE '2' END, PreFincaSuCentroDiProduzione = CASE CodiceReparto WHEN '1' THEN 1 ELSE 0 END");
            string r = CassaMaster.Invia(97, Comanda("PALM99", 7, "100:2"));
            Assert.NotEqual("OK", r);
            Assert.Equal("OK", CassaMaster.Invia(97, Comanda("PALM01", 7, "100:2", "101:0")));
            Assert.True(File.Exists(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T7.occupato.xml")));
            Assert.Contains("<Codice>101</Codice>", CassaMaster.Invia(94, "<richiestaconto><sala>0</sala><tavolo>7</tavolo></richiestaconto>"));
            Assert.Contains("<Stato>", CassaMaster.Invia(98, "0:7;0:8"));
            Assert.Contains("PANE", CassaMaster.Invia(99, "PALM01"));
            Assert.Equal("OK", CassaMaster.Invia(96, "<richiestaconto><sala>0</sala><tavolo>7</tavolo></richiestaconto>"));
            System.Threading.Thread.Sleep(8000);
            Console.WriteLine(r);
            Console.WriteLine(m.Uscita);
        }
    }
}
