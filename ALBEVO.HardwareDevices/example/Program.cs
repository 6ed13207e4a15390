/*
 * Connects to one terminal at the host and port given on the command line, pings it, then prints
 * its version, its log status and each entry that GetLog returns when given the current line for
 * both arguments. It returns 1 when the argument count is wrong and 0 when every call completes.
 */
using System;

namespace ALBEVO.HardwareDevices.Example
{
    // Example: pings a terminal and prints its version, log status and log.
    // Usage: TerminalExample.exe <host> <port>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.WriteLine("Usage: TerminalExample.exe <host> <port>");
                return 1;
            }
            // int.Parse throws when the port is not a number, so a bad port ends the program with
            // an exception rather than exit code 1.
            SingleMorphoAccessCommunicator terminal = new SingleMorphoAccessCommunicator(new DeviceAddress(args[0], int.Parse(args[1])));
            terminal.Ping();
            Console.WriteLine("Ping: ok");
            Console.WriteLine("Version: " + terminal.GetVersion());
            LogStatus status = terminal.GetLogStatus();
            Console.WriteLine("Log: {0} of {1} lines, {2} bytes a line", status.CurrentLine, status.MaxNumberOfLines, status.LineSize);
            foreach (LogEntry entry in terminal.GetLog(status.CurrentLine, status.CurrentLine))
                Console.WriteLine("  {0:yyyy-MM-dd HH:mm:ss} user {1} {2} {3} {4}", entry.DateTime, entry.UserId, entry.ActionType, entry.OperationResult, entry.FunctionKey);
            return 0;
        }
    }
}
