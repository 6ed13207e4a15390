/*
 * A parsed reply that carries one record's user database index.
 */
namespace ALBEVO.HardwareDevices
{
    internal class AddDatabaseRecordResponse : IlvCommandResponse
    {
        public int UserDatabaseIndex { get; set; }
    }
}
