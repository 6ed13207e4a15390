/*
 * Builds the log-status query, whose value field is a single zero byte, and decodes the device's
 * reply into a LogStatus. A non-zero request status at reply index 3 throws before any field is
 * read. Otherwise the fields are taken from fixed offsets 4 through 12.
 */
using System;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// This command is used to read the log status.
    /// </summary>
    class GetLogStatusRequest : IlvCommandRequest
    {
        protected override void GetValueField(System.Collections.Generic.List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.GetLogStatus;
            valueField.Add(0x00);//specific value
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CommandUtils.CheckReplyCommandID(reply, (byte)IlvCommandSet.GetLogStatus);

            if (reply[3] != 0x00)
                RaiseRequestStatusException(reply[3]);

            GetLogStatusResponse response = new GetLogStatusResponse();
            
            LogStatus logStatus = new LogStatus();
            // Both flags compare against LogStates values, so any other byte reads as false; the
            // three counts that follow are two-byte values at offsets 5, 7 and 9.
            logStatus.LogEnabled = (reply[4] == (byte)LogStates.Enabled);
            logStatus.CurrentLine = CommandUtils.IntFromBytes(reply, 5, 2);
            logStatus.MaxNumberOfLines = CommandUtils.IntFromBytes(reply, 7, 2);
            logStatus.LineSize = CommandUtils.IntFromBytes(reply, 9, 2);
            logStatus.IsCorrupted = (reply[11] == (byte)LogStates.Corrupted);
            logStatus.Version = reply[12];

            response.LogStatus = logStatus;
            return response;
        }

        /// <summary>
        /// Always throws, with a null message for codes other than Error and CommandParameter.
        /// </summary>
        private void RaiseRequestStatusException(byte requestStatus)
        {
            string message = null;
            if (requestStatus == (byte)StatusCodes.Error)
                message = "Execution Failed";
            else if (requestStatus == (byte)StatusCodes.CommandParameter)
                message = "Invalid Parameters";

            throw new MorphoAccessRequestStatusException(requestStatus, message);
        }
    }
}
