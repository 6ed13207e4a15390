/*
 * Checks how failures reach the caller. A nonzero request status becomes
 * MorphoAccessRequestStatusException carrying its text, and a bad base status becomes
 * MorphoAccessException with the error-table text. A reply naming another command is refused. A
 * terminal that does not answer raises SocketException when called directly, sets Error in the
 * Async form, and becomes a per-terminal Exception in the Multiple form while the other terminal
 * still succeeds.
 */
using System;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;
using static ALBEVO.HardwareDevices.Tests.Terminals;
using Multi = ALBEVO.HardwareDevices.MultipleMorphoAccessCommunicator;

namespace ALBEVO.HardwareDevices.Tests
{
    /// <summary>
    /// The rules the jobs rest on: statuses, foreign replies and terminals that do not answer.
    /// </summary>
    public class RuleTests
    {
        [Fact]
        public void NonZeroRequestStatusThrowsWithItsText()
        {
            using (Terminals t = new Terminals())
            {
                t.Single.CreateDatabase(1, 10, 1, null);
                // Creating database 1 a second time gets status 0xFF, and its text becomes the
                // exception message.
                MorphoAccessRequestStatusException ex = Assert.Throws<MorphoAccessRequestStatusException>(() => t.Single.CreateDatabase(1, 10, 1, null));
                Assert.Equal(0xFF, ex.RequestStatus);
                Assert.Equal("Execution Failed", ex.Message);
                // The Async form reports it as Error.
                AsyncCompletedEventArgs e = Await<AsyncCompletedEventArgs>(h => t.Single.EraseAllRecordsCompleted += h, () => t.Single.EraseAllRecordsAsync(7, null));
                // Database 7 was never created, so erasing its records fails, and the Async form
                // reports this through Error instead of throwing.
                Assert.IsType<MorphoAccessRequestStatusException>(e.Error);
            }
        }

        [Fact]
        public void BaseStatusThrowsWithErrorCodesTableText()
        {
            using (Terminals t = new Terminals())
            {
                t.Single.CreateDatabase(1, 10, 1, null);
                t.Single.AddDatabaseRecord(1, new byte[] { 1 }, null, "u1", null);
                // Adding user u1 twice to the same database gets base status 0xF8, and the message
                // pairs the code with its table text.
                MorphoAccessException ex = Assert.Throws<MorphoAccessException>(() => t.Single.AddDatabaseRecord(1, new byte[] { 2 }, null, "u1", null));
                Assert.Equal("Unexpected base status: 0xF8 - The person is already in this database", ex.Message);
            }
        }

        [Fact]
        public void ReplyToAnotherCommandIsRefused()
        {
            // A peer that answers every frame with a Ping reply.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            // Port 0 lets the system pick a free port, which is read back from LocalEndpoint for
            // the communicator.
            listener.Start();
            new Thread(() =>
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    // The peer reads only the three header bytes, then answers with a reply whose
                    // first byte is 8, whatever command was sent.
                    byte[] header = new byte[3];
                    client.GetStream().Read(header, 0, 3);
                    client.GetStream().Write(new byte[] { 8, 1, 0, 0 }, 0, 4);
                }
            }) { IsBackground = true }.Start();
            SingleMorphoAccessCommunicator single = new SingleMorphoAccessCommunicator(new DeviceAddress("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port));
            // EraseLog is sent, but the reply names command 0x08, so the communicator throws
            // instead of accepting it.
            MorphoAccessException ex = Assert.Throws<MorphoAccessException>(() => single.EraseLog());
            Assert.Contains("Reply to command 0x08", ex.Message);
            listener.Stop();
        }

        [Fact]
        public void TerminalThatDoesNotAnswerIsAnErrorOfItsOwn()
        {
            using (Terminals t = new Terminals())
            {
                // An address the test expects no terminal to answer, so the blocking Ping fails
                // with a socket error.
                SingleMorphoAccessCommunicator down = new SingleMorphoAccessCommunicator(DownAddress());
                Assert.ThrowsAny<SocketException>(() => down.Ping());
                Assert.NotNull(Await<AsyncCompletedEventArgs>(h => down.PingCompleted += h, () => down.PingAsync(null)).Error);

                t.A.Finger = new byte[] { 1 };
                // Only the second target is redirected, so A still answers while B's slot fails.
                t.Multiple.Targets[1] = DownAddress();
                // No database was created in this test; with the save flag false, A's enroll still
                // succeeds.
                EnrollResult[] results = Await<Multi.EnrollCompletedEventArgs>(h => t.Multiple.EnrollCompleted += h, () => t.Multiple.EnrollAsync(1, 1, 10, "u1", false, null, null)).Results;
                Assert.Null(results[0].Exception);
                Assert.Equal(new byte[] { 1 }, results[0].BiometricData1);
                // The failed terminal's slot holds the socket exception and no data, while A's
                // slot carries its finger bytes.
                Assert.IsAssignableFrom<SocketException>(results[1].Exception);
                Assert.Null(results[1].BiometricData1);
            }
        }
    }
}
