/*
 * Builds the GetConfiguration request, whose value field is empty, and parses its reply into a
 * MorphoAccessConfiguration. After the command ID, length and status bytes, the parser walks
 * length-prefixed parameter texts and splits each one at its first '='.
 */
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Reads the configuration. The reply is the status, then each parameter as a two-byte length
    /// and the text "name=value".
    /// </summary>
    internal class GetConfigurationRequest : IlvCommandRequest
    {
        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.GetConfiguration;
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.GetConfiguration);
            GetConfigurationResponse response = new GetConfigurationResponse();
            response.Configuration = new MorphoAccessConfiguration();
            int offset = 4;
            // Parsing starts at offset 4 and continues while the offset lies inside the reply. A
            // reply holding only the status gives an empty parameter set.
            while (offset < reply.Length)
            {
                int length = CommandUtils.IntFromBytes(reply, offset, 2);
                string parameter = CommandUtils.StringFromBytes(reply, offset + 2, length);
                int equals = parameter.IndexOf('=');
                // Example: the text "a=b=c" gives the key "a" and the value "b=c". A repeated name
                // keeps its last value because the indexer overwrites.
                response.Configuration.Parameters[parameter.Substring(0, equals)] = parameter.Substring(equals + 1);
                offset += 2 + length;
            }
            return response;
        }
    }

    internal class GetConfigurationResponse : IlvCommandResponse
    {
        public MorphoAccessConfiguration Configuration { get; set; }
    }
}
