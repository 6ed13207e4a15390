using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Empties the log. The value field is empty; the reply is the status alone.
    /// </summary>
    internal class EraseLogRequest : IlvCommandRequest
    {
        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.EraseLog;
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.EraseLog);
            return IlvCommandResponse.Empty;
        }
    }
}
