/*
 * Encodes a MorphoAccessConfiguration into the value field of the SetConfiguration command and
 * checks the reply, which carries no data. Configuration must be set before the value field is
 * built, because its Parameters collection is read directly.
 */
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Writes configuration parameters. Each parameter is a two-byte length and the text
    /// "name=value"; the reply is the status alone.
    /// </summary>
    internal class SetConfigurationRequest : IlvCommandRequest
    {
        private MorphoAccessConfiguration m_configuration;

        public MorphoAccessConfiguration Configuration
        {
            get { return m_configuration; }
            set { m_configuration = value; }
        }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.SetConfiguration;
            foreach (KeyValuePair<string, string> parameter in m_configuration.Parameters)
            {
                // The length prefix is the size of the encoded text, not its character count.
                // Assuming one byte per character, "volume=5" would get a prefix of 8.
                byte[] parameterBytes = CommandUtils.StringToBytes(parameter.Key + "=" + parameter.Value);
                valueField.AddRange(CommandUtils.IntToBytes(parameterBytes.Length, 2));
                valueField.AddRange(parameterBytes);
            }
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.SetConfiguration);
            return IlvCommandResponse.Empty;
        }
    }
}
