using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Opens or closes the distant session; the value field is the mode byte. The reply is the
    /// status alone.
    /// </summary>
    internal class SetDistantSessionRequest : IlvCommandRequest
    {
        public DistantSessionMode Mode { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.SetDistantSession;
            valueField.Add((byte)Mode);
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.SetDistantSession);
            return IlvCommandResponse.Empty;
        }
    }
}
