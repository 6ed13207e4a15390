using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Removes every database. The value field is empty; the reply is the status alone.
    /// </summary>
    internal class EraseAllDatabasesRequest : IlvCommandRequest
    {
        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.EraseAllDatabases;
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.EraseAllDatabases);
            return IlvCommandResponse.Empty;
        }
    }
}
