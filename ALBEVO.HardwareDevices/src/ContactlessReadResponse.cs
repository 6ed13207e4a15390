/*
 * A parsed reply that carries card data and a serial number.
 */
namespace ALBEVO.HardwareDevices
{
    internal class ContactlessReadResponse : IlvCommandResponse
    {
        public byte[] CardData { get; set; }
        public string SerialNumber { get; set; }
    }
}
