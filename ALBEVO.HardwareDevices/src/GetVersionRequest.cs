using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Reads what the terminal says of itself. The value field is empty; the reply is the status,
    /// then the product name and the software version, each a two-byte length and its text.
    /// </summary>
    internal class GetVersionRequest : IlvCommandRequest
    {
        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.GetVersion;
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.GetVersion);
            GetVersionResponse response = new GetVersionResponse();
            response.Version = new MorphoAccessVersion();
            int productLength = CommandUtils.IntFromBytes(reply, 4, 2);
            response.Version.ProductName = CommandUtils.StringFromBytes(reply, 6, productLength);
            int softwareLength = CommandUtils.IntFromBytes(reply, 6 + productLength, 2);
            response.Version.SoftwareVersion = CommandUtils.StringFromBytes(reply, 8 + productLength, softwareLength);
            return response;
        }
    }

    internal class GetVersionResponse : IlvCommandResponse
    {
        public MorphoAccessVersion Version { get; set; }
    }
}
