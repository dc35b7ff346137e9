using System;
using System.Collections.Generic;
using StruttureDati;

namespace Palmare.ToAndroid
{
    /// <summary>
    /// Stato dei tavoli della piantina del palmare (messaggio 98). Richiesta: i tavoli della piantina come testo
    /// "sala:tavolo;sala:tavolo;..."; risposta: <see cref="ST"/> in XML, lo stato di ognuno (valore di SituazioneTavolo).
    /// </summary>
    public class CaricamentoTavoli
    {
        public StatoTavoli ST = new StatoTavoli();

        public CaricamentoTavoli(string piantina)
        {
            foreach (string t in piantina.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] v = t.Split(':');
                int sala = Convert.ToInt32(v[0]), numero = Convert.ToInt32(v[1]);
                ST.Tavoli.Add(new StatoTavolo { Sala = sala, Numero = numero, Stato = (int)elementiGestioneTavoli.stato(sala, numero) });
            }
        }
    }

    public class StatoTavoli : XmlPalmare
    {
        public List<StatoTavolo> Tavoli = new List<StatoTavolo>();
    }

    public class StatoTavolo
    {
        public int Sala;
        public int Numero;
        public int Stato;
    }
}
