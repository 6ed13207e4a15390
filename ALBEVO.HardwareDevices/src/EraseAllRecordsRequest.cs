using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Removes every record of one database, whose ID is the value field. The reply is the status
    /// alone.
    /// </summary>
    internal class EraseAllRecordsRequest : IlvCommandRequest
    {
        private int m_databaseID;

        public int DatabaseID
        {
            get { return m_databaseID; }
            set { m_databaseID = CheckDatabaseID(value); }
        }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.EraseAllRecords;
            valueField.Add((byte)m_databaseID);
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.EraseAllRecords);
            return IlvCommandResponse.Empty;
        }
    }
}
