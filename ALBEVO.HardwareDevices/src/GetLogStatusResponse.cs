/*
 * A parsed GetLogStatus reply that holds the decoded LogStatus.
 */
namespace ALBEVO.HardwareDevices
{
    internal class GetLogStatusResponse : IlvCommandResponse
    {
        public LogStatus LogStatus { get; set; }
    }
}
