namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Defines the possible contactless read actions
    /// </summary>
    public enum ContactlessReadAction
    {
        /// <summary>
        /// Read the card serial number
        /// </summary>
        ReadSerialNumber = 0,
        /// <summary>
        /// Read data blocks from the card
        /// </summary>
        ReadDataCard = 1,
        /// <summary>
        /// Read the card serial number with timeout
        /// </summary>
        ReadSerialNumberTimeout = 2,
        /// <summary>
        /// Read data blocks from the card with timeout
        /// </summary>
        ReadDataCardTimeout = 3
    }

    /// <summary>
    /// Defines the key used to read a contactless card
    /// </summary>
    public enum ContactlessReadKey
    {
        /// <summary>
        /// No key
        /// </summary>
        None = 0,
        /// <summary>
        /// Key A, then key B
        /// </summary>
        AThenB = 1,
        /// <summary>
        /// Key A
        /// </summary>
        A = 2,
        /// <summary>
        /// Key B
        /// </summary>
        B = 3
    }
}
