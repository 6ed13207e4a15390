using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Reads NumberOfLines log lines, starting OffsetFromCurrentLine lines before the current
    /// line. Value field: two-byte offset, two-byte number of lines. The reply is the status, a
    /// two-byte count, then the lines, all of one size (LogStatus.LineSize):
    /// [0] action type, [1..6] year - 2000, month, day, hour, minute, second, [7] operation
    /// result, [8] function key, [9] T&amp;A key, [10..11] duration and [12..13] time left, in
    /// tenths of a second, [14..37] user ID. An identification line goes on with [38] flash type,
    /// [39..54] database name, [55..58] user index; an authentication line with [38] acquisition
    /// threshold, [39] matching threshold, [40] finger number.
    /// </summary>
    internal class GetLogRequest : IlvCommandRequest
    {
        public int OffsetFromCurrentLine { get; set; }
        public int NumberOfLines { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.GetLog;
            valueField.AddRange(CommandUtils.IntToBytes(OffsetFromCurrentLine, 2));
            valueField.AddRange(CommandUtils.IntToBytes(NumberOfLines, 2));
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.GetLog);
            LogEntry[] entries = new LogEntry[CommandUtils.IntFromBytes(reply, 4, 2)];
            int lineSize = entries.Length == 0 ? 0 : (reply.Length - 6) / entries.Length;
            for (int i = 0; i < entries.Length; i++)
                entries[i] = DecodeLine(reply, 6 + i * lineSize);
            GetLogResponse response = new GetLogResponse();
            response.LogEntries = entries;
            return response;
        }

        private static LogEntry DecodeLine(byte[] data, int line)
        {
            LogEntry entry;
            ActionType actionType = (ActionType)data[line];
            if (actionType == ActionType.LocalIdentification)
            {
                IdentificationRecord identification = new IdentificationRecord();
                identification.FlashType = data[line + 38];
                identification.BaseName = CommandUtils.StringFromBytes(data, line + 39, 16);
                identification.UserIndex = CommandUtils.IntFromBytes(data, line + 55, 4);
                entry = identification;
            }
            else
            {
                AuthenticationRecord authentication = new AuthenticationRecord();
                authentication.AcquisitionThreshold = data[line + 38];
                authentication.MatchingThreshold = data[line + 39];
                authentication.FingerNumber = data[line + 40];
                entry = authentication;
            }
            entry.ActionType = actionType;
            entry.DateTime = new DateTime(2000 + data[line + 1], data[line + 2], data[line + 3], data[line + 4], data[line + 5], data[line + 6]);
            entry.OperationResult = (OperationResult)data[line + 7];
            entry.FunctionKey = (FunctionKey)(data[line + 8] & 0xC0);
            entry.ExtendedTimeAndAttendanceKey = (KeyboardKey)data[line + 9];
            entry.OperationDuration = TimeSpan.FromMilliseconds(100 * CommandUtils.IntFromBytes(data, line + 10, 2));
            entry.OperationTimeout = TimeSpan.FromMilliseconds(100 * CommandUtils.IntFromBytes(data, line + 12, 2));
            entry.UserId = CommandUtils.StringFromBytes(data, line + 14, 24);
            return entry;
        }
    }

    internal class GetLogResponse : IlvCommandResponse
    {
        public LogEntry[] LogEntries { get; set; }
    }
}
