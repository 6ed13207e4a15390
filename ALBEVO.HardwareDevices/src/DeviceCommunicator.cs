/*
 * Moves request frames to terminals over TCP and returns their reply frames. GetReply opens a new
 * connection each time and writes the whole request. It then reads a three-byte header, whose
 * bytes 1..2 give the little-endian length of the value that follows, and returns header and value
 * as one array. GetReplyAsync runs this on a pool thread and reports through GetReplyCompleted.
 * MultipleTargetsRequest starts one communicator per target, fills one RequestReply per target
 * from the callbacks, and raises ExecuteCompleted when a shared pending counter reaches zero.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Threading;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// A terminal's host name or IP address and TCP port.
    /// </summary>
    public class DeviceAddress
    {
        private string m_host;
        private int m_port;

        public DeviceAddress(string host, int port)
        {
            m_host = host;
            m_port = port;
        }

        public string Host
        {
            get { return m_host; }
        }

        public int Port
        {
            get { return m_port; }
        }

        public override string ToString()
        {
            return m_host + ":" + m_port;
        }
    }

    /// <summary>
    /// Sends one request frame to a terminal over a new TCP connection and reads its reply frame.
    /// </summary>
    internal class DeviceCommunicator
    {
        private DeviceAddress m_deviceAddress;

        public DeviceCommunicator(DeviceAddress deviceAddress)
        {
            m_deviceAddress = deviceAddress;
        }

        public byte[] GetReply(byte[] request)
        {
            // The using block disposes the client after each reply, so no connection is kept
            // between calls.
            using (TcpClient client = new TcpClient())
            {
                client.Connect(m_deviceAddress.Host, m_deviceAddress.Port);
                NetworkStream stream = client.GetStream();
                stream.Write(request, 0, request.Length);
                // The header has the same layout as the start of a request frame: byte 0 is the
                // command ID and bytes 1..2 are the value length.
                byte[] header = ReadBytes(stream, 3);
                // Example: the header bytes 05 0A 00 give a length of 0x000A, so 10 more bytes are
                // read.
                byte[] value = ReadBytes(stream, CommandUtils.IntFromBytes(header, 1, 2));
                // The full frame is returned so that BuildResponse offsets count from the command
                // ID, which puts the status at index 3.
                byte[] reply = new byte[3 + value.Length];
                header.CopyTo(reply, 0);
                value.CopyTo(reply, 3);
                return reply;
            }
        }

        /// <summary>
        /// Runs GetReply on a pool thread; GetReplyCompleted brings the reply or the error.
        /// </summary>
        public void GetReplyAsync(byte[] request)
        {
            // Errors from GetReply are caught and handed over in the event args instead of
            // escaping the pool thread. The event is raised on that pool thread, so handlers run
            // there.
            ThreadPool.QueueUserWorkItem(delegate
            {
                byte[] reply = null;
                Exception error = null;
                try
                {
                    reply = GetReply(request);
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                if (GetReplyCompleted != null)
                    GetReplyCompleted(this, new GetReplyCompletedEventArgs(reply, error));
            });
        }

        public event EventHandler<GetReplyCompletedEventArgs> GetReplyCompleted;

        private static byte[] ReadBytes(NetworkStream stream, int count)
        {
            byte[] buffer = new byte[count];
            int read = 0;
            // Stream.Read may return fewer bytes than requested, so reading repeats until count
            // bytes arrive. A return of 0 means the peer closed the connection.
            while (read < count)
            {
                int n = stream.Read(buffer, read, count - read);
                if (n == 0)
                    throw new MorphoAccessException("The terminal closed the connection before its reply was complete");
                read += n;
            }
            return buffer;
        }
    }

    internal class GetReplyCompletedEventArgs : EventArgs
    {
        private byte[] m_reply;
        private Exception m_exception;

        public GetReplyCompletedEventArgs(byte[] reply, Exception exception)
        {
            m_reply = reply;
            m_exception = exception;
        }

        public byte[] Reply
        {
            get { return m_reply; }
        }

        public Exception Exception
        {
            get { return m_exception; }
        }
    }

    /// <summary>
    /// One terminal's reply, or the error that took its place.
    /// </summary>
    internal class RequestReply
    {
        public DeviceAddress DeviceAddress;
        public byte[] Reply;
        public Exception Exception;
    }

    /// <summary>
    /// Sends the same request to several terminals at once. ExecuteCompleted is raised once every
    /// terminal has answered or failed; Replies then holds one entry per target, in target order.
    /// </summary>
    internal class MultipleTargetsRequest
    {
        private List<DeviceAddress> m_targets;
        private byte[] m_request;
        private List<RequestReply> m_replies = new List<RequestReply>();
        private int m_pending;

        public MultipleTargetsRequest(List<DeviceAddress> targets, byte[] request)
        {
            m_targets = targets;
            m_request = request;
        }

        public List<RequestReply> Replies
        {
            get { return m_replies; }
        }

        public void ExecuteAsync()
        {
            // ToArray copies the target list, so changes to the caller's list during the run do
            // not change which terminals are contacted.
            DeviceAddress[] targets = m_targets.ToArray();
            foreach (DeviceAddress target in targets)
            {
                RequestReply reply = new RequestReply();
                reply.DeviceAddress = target;
                // Every entry is added before any request starts, so Replies keeps target order
                // whatever order the answers arrive in.
                m_replies.Add(reply);
            }
            // The counter is set before any request is queued, so no callback can decrement it
            // before it holds the full count.
            m_pending = targets.Length;
            // With no targets, ExecuteCompleted is raised at once on the caller's thread.
            if (m_pending == 0)
            {
                OnExecuteCompleted();
                return;
            }
            foreach (RequestReply reply in m_replies)
            {
                // The per-iteration copy ties each handler to its own entry rather than to the
                // loop variable.
                RequestReply current = reply;
                DeviceCommunicator communicator = new DeviceCommunicator(current.DeviceAddress);
                communicator.GetReplyCompleted += delegate(object sender, GetReplyCompletedEventArgs e)
                {
                    current.Reply = e.Reply;
                    current.Exception = e.Exception;
                    // Interlocked.Decrement lets only the last callback see zero, so
                    // ExecuteCompleted fires once, on the pool thread of whichever terminal
                    // finished last.
                    if (Interlocked.Decrement(ref m_pending) == 0)
                        OnExecuteCompleted();
                };
                communicator.GetReplyAsync(m_request);
            }
        }

        public event EventHandler ExecuteCompleted;

        private void OnExecuteCompleted()
        {
            if (ExecuteCompleted != null)
                ExecuteCompleted(this, EventArgs.Empty);
        }
    }
}
