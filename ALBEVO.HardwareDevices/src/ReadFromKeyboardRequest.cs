using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Shows a prompt and waits up to Timeout seconds for keys. Value field: two-byte timeout,
    /// then the prompt text. The reply is the status, then the keys typed.
    /// </summary>
    internal class ReadFromKeyboardRequest : IlvCommandRequest
    {
        public int Timeout { get; set; }
        public string Prompt { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.ReadFromKeyboard;
            valueField.AddRange(CommandUtils.IntToBytes(Timeout, 2));
            valueField.AddRange(CommandUtils.StringToBytes(Prompt));
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.ReadFromKeyboard);
            ReadFromKeyboardResponse response = new ReadFromKeyboardResponse();
            response.InputContent = CommandUtils.StringFromBytes(reply, 4, reply.Length - 4);
            return response;
        }
    }

    internal class ReadFromKeyboardResponse : IlvCommandResponse
    {
        public string InputContent { get; set; }
    }
}
