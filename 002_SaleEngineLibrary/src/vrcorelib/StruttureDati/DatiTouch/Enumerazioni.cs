namespace vrcorelib.StruttureDati.DatiTouch
{
    /// <summary>Comandi del touch screen virtuale (EnumTipo.vrTouchScreenVirtuale).</summary>
    public enum CommandTouch
    {
        /// <summary>Due righe di testo da 35 colonne separate da "\r\n" (come StruttureDati.EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1).</summary>
        LineeDiTesto = 4
    }
}
