using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Checks that the terminal answers. The value field is empty; the reply is the status alone.
    /// </summary>
    internal class PingRequest : IlvCommandRequest
    {
        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.Ping;
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.Ping);
            return IlvCommandResponse.Empty;
        }
    }
}
