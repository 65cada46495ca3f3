namespace GalneLio.SignalR.Payloads
{
    /// <summary>
    /// Common envelope fields shared by every payload exchanged with the hub.
    /// </summary>
    internal interface IPayload
    {
        #region "Property"

        /// <summary>
        /// Nome del Server da aggiungere alla request
        /// </summary>
        string NomeServer { get; set; }

        /// <summary>
        /// Id Client da cui è stato creato il Payload, il Server deve rispondere mantenendo questo parametro nella risposta!
        /// </summary>
        string ClientGuid { get; set; }

        /// <summary>
        /// Comando da eseguire ed il cui resoconto è rappresentato in Payload, deve coincidere nel Client e nel Server in modo da ottenere coerenza nello scambio di informazioni
        /// </summary>
        string Command { get; set; }

        #endregion
    }
}
