using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Waits up to Timeout seconds for a finger and looks for it in a database. Value field:
    /// database ID, two-byte timeout, two-byte matching threshold. The reply is the status, the
    /// record's four-byte index, then its user ID.
    /// </summary>
    internal class IdentifyRequest : IlvCommandRequest
    {
        private int m_databaseID;

        public int DatabaseID
        {
            get { return m_databaseID; }
            set { m_databaseID = CheckDatabaseID(value); }
        }

        public int Timeout { get; set; }
        public int MatchingThreshold { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.Identify;
            valueField.Add((byte)m_databaseID);
            valueField.AddRange(CommandUtils.IntToBytes(Timeout, 2));
            valueField.AddRange(CommandUtils.IntToBytes(MatchingThreshold, 2));
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.Identify);
            IdentifyResponse response = new IdentifyResponse();
            response.UserDatabaseIndex = CommandUtils.IntFromBytes(reply, 4, 4);
            response.UserID = CommandUtils.StringFromBytes(reply, 8, reply.Length - 8);
            return response;
        }
    }

    internal class IdentifyResponse : IlvCommandResponse
    {
        public int UserDatabaseIndex { get; set; }
        public string UserID { get; set; }
    }
}
