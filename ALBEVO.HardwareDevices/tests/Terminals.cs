using System;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using MorphoAccessStandIn;
using Xunit;
using static ALBEVO.HardwareDevices.MultipleMorphoAccessCommunicator;

namespace ALBEVO.HardwareDevices.Tests
{
    /// <summary>
    /// Two terminal stand-ins on free ports of 127.0.0.1, with a SingleMorphoAccessCommunicator
    /// for the first and a MultipleMorphoAccessCommunicator for both.
    /// </summary>
    public sealed class Terminals : IDisposable
    {
        public readonly TerminalStandIn A = new TerminalStandIn(0);
        public readonly TerminalStandIn B = new TerminalStandIn(0);
        public readonly SingleMorphoAccessCommunicator Single;
        public readonly MultipleMorphoAccessCommunicator Multiple = new MultipleMorphoAccessCommunicator();

        public Terminals()
        {
            // Both must start before Address is called: until the listener is bound, Port still
            // reports the 0 it was created with.
            A.Start();
            B.Start();
            Single = new SingleMorphoAccessCommunicator(Address(A));
            // AssertBothOk expects results in this order, A first and B second.
            Multiple.Targets.Add(Address(A));
            Multiple.Targets.Add(Address(B));
        }

        public static DeviceAddress Address(TerminalStandIn terminal)
        {
            return new DeviceAddress("127.0.0.1", terminal.Port);
        }

        /// <summary>An address where nothing listens.</summary>
        public static DeviceAddress DownAddress()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            // The port was free when bound and is released again at once, so connecting to it is
            // refused unless another program takes it meanwhile.
            listener.Stop();
            return new DeviceAddress("127.0.0.1", port);
        }

        /// <summary>Subscribes, starts the command and waits for its completed event.</summary>
        public static T Await<T>(Action<EventHandler<T>> subscribe, Action start) where T : EventArgs
        {
            T result = null;
            ManualResetEvent done = new ManualResetEvent(false);
            // Subscribing before start catches a completion that fires at once; result is read
            // only after WaitOne sees Set.
            subscribe((sender, e) => { result = e; done.Set(); });
            start();
            Assert.True(done.WaitOne(10000), "no completed event");
            return result;
        }

        /// <summary>Asserts a Multiple command succeeded on both terminals, in target order.</summary>
        public void AssertBothOk(CommandResult[] results)
        {
            Assert.Equal(2, results.Length);
            Assert.Equal(A.Port, results[0].DeviceAddress.Port);
            Assert.Equal(B.Port, results[1].DeviceAddress.Port);
            Assert.Null(results[0].Exception);
            Assert.Null(results[1].Exception);
        }

        public void Dispose()
        {
            A.Stop();
            B.Stop();
        }
    }
}
