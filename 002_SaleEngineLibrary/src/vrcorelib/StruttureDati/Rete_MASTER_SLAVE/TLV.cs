using System;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Lettura di un record TLV del server delle casse e dei palmari:
    /// [T 1 byte][L Int32 big-endian, numero di byte di V][V].
    /// (EntitaBuffer/TLVRiassemblatore di CommonLibrary hanno la lunghezza little-endian del canale touch.)
    /// </summary>
    public class TLVParser
    {
        public byte T;
        public byte[] V;
        /// <summary>
        /// Vero quando sono arrivati l'intestazione e tutti gli L byte di V.
        /// </summary>
        public bool isComplete;

        public TLVParser(byte[] dati)
        {
            if (dati == null || dati.Length < 5)
                return;
            T = dati[0];
            int l = (dati[1] << 24) | (dati[2] << 16) | (dati[3] << 8) | dati[4];
            if (l < 0 || dati.Length - 5 < l)
                return;
            V = new byte[l];
            Array.Copy(dati, 5, V, 0, l);
            isComplete = true;
        }
    }

    /// <summary>
    /// Costruzione di un record TLV: [T][L Int32][V], L big-endian se bigEndian (il formato del server).
    /// </summary>
    public class TLVCostructor
    {
        public byte[] dataToSend;

        public TLVCostructor(byte T, byte[] V, bool bigEndian)
        {
            byte[] l = BitConverter.GetBytes(V.Length);
            if (bigEndian == BitConverter.IsLittleEndian)
                Array.Reverse(l);
            dataToSend = new byte[5 + V.Length];
            dataToSend[0] = T;
            Array.Copy(l, 0, dataToSend, 1, 4);
            Array.Copy(V, 0, dataToSend, 5, V.Length);
        }
    }
}
