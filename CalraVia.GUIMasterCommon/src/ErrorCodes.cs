namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Enum di codici di errore specifici per il GUIMaster
    /// </summary>
    public enum ErrorCodes
    {
        // Codice di errore di default
        undefined              = - 1,
        cantCancelTmpDir       = 1,   // 0001: Errore durante la cancellazione della cartella temporanea
        alteredIniFile         = 2,   // 0002: file di preferenze alterato. Ripristinare il contenuto originale.
        cantEncodeHMAC         = 3,   // 0003: errore durante la codifica con l'algoritmo hmac.
        unableToCopyFolder     = 4,
        cantConstructGUIMaster = 10,  // 0010: impossibile costruire un GUIMaster
    }
}
