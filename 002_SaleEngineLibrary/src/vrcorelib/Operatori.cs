/*
 * Data class for a cash-register operator: its code, description, password, level, active flag and
 * a set of yes/no permissions, with no logic of its own.
 */
using System;

namespace vrcorelib
{
    /// <summary>
    /// Operatore di cassa con i permessi che il motore controlla. Base di OperatoreTransazione.
    /// </summary>
    public class Operatori
    {
        public string Codice { get; set; }
        public string Descrizione { get; set; }
        public string PWD { get; set; }
        public int Livello { get; set; }
        public bool? Attivo { get; set; }
        /// <summary>
        /// Each permission flag is nullable, so an unset value stays distinct from false and
        /// whoever reads it must choose how to treat null.
        /// </summary>
        public bool? AutorizzaAnnulloSct { get; set; }
        public bool? AutorizzaAperturaCassetto { get; set; }
        public bool? AutorizzaCorrezione { get; set; }
        public bool? AutorizzaMaggManuali { get; set; }
        public bool? AutorizzaPrezziAlternativi { get; set; }
        public bool? AutorizzaScontiManuali { get; set; }
        public bool? AutorizzaSospensioneSct { get; set; }
        public bool? AutorizzaSupLimitiTender { get; set; }
    }
}
