// STAND-IN for the time service (a SOAP 1.1 server that cannot be had here).
// It answers the four operations of TR2KDirectoWS on http://127.0.0.1:PORT/:
// GenerateTRX keeps each TRX (a line in the file named by --trx-file, and on its output) and
// answers True; CheckTerminalGUID answers True only for the terminals it was started with
// (GUID, XPontoID, CODEMP); ImAlive records the message; CheckValidLicense is a licence server
// and ALWAYS answers False.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace TimeServiceStandIn
{
    public class TimeServiceStandIn
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace Tempuri = "http://tempuri.org/";

        /// <summary>The terminals it knows, as "GUID;XPontoID;CODEMP".</summary>
        public List<string> Terminals = new List<string>();
        public List<string> Trx = new List<string>();
        public List<string> AliveMessages = new List<string>();
        /// <summary>False makes GenerateTRX refuse every TRX; only a test sets it.</summary>
        public bool AcceptTrx = true;
        public string TrxFile;

        private HttpListener m_listener = new HttpListener();

        public TimeServiceStandIn(int port)
        {
            m_listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        }

        public void Start()
        {
            m_listener.Start();
            Thread thread = new Thread(Serve);
            thread.IsBackground = true;
            thread.Start();
        }

        public void Stop()
        {
            m_listener.Close();
        }

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try
                {
                    context = m_listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    XElement operation = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
                    bool result;
                    lock (this)
                        result = Answer(operation.Name.LocalName, name => (string)operation.Element(Tempuri + name));
                    XElement response = new XElement(Tempuri + (operation.Name.LocalName + "Response"),
                        new XElement(Tempuri + (operation.Name.LocalName + "Result"), result ? "true" : "false"));
                    Write(context, 200, new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", response))));
                }
                catch (Exception ex)
                {
                    Write(context, 500, new XDocument(new XElement(Soap + "Envelope", new XElement(Soap + "Body",
                        new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", ex.Message))))));
                }
            }
        }

        private bool Answer(string operation, Func<string, string> parameter)
        {
            switch (operation)
            {
                case "GenerateTRX":
                    if (!AcceptTrx)
                        return false;
                    Trx.Add(parameter("TRX"));
                    Console.WriteLine("TRX " + parameter("TRX"));
                    if (TrxFile != null)
                        File.AppendAllText(TrxFile, parameter("TRX") + Environment.NewLine);
                    return true;
                case "CheckTerminalGUID":
                    return Terminals.Contains(parameter("GUID") + ";" + parameter("XPontoID") + ";" + parameter("CODEMP"));
                case "ImAlive":
                    AliveMessages.Add(parameter("AliveMessage"));
                    Console.WriteLine("ImAlive " + parameter("AliveMessage"));
                    return true;
                case "CheckValidLicense":
                    Console.WriteLine("CheckValidLicense " + parameter("CODEMP") + " " + parameter("NIFEMP") + ": refused");
                    return false;
                default:
                    throw new InvalidOperationException("Unknown operation " + operation);
            }
        }

        private static void Write(HttpListenerContext context, int status, XDocument document)
        {
            byte[] body = Encoding.UTF8.GetBytes(document.Declaration + document.ToString(SaveOptions.DisableFormatting));
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        /// <summary>
        /// Options: --port N (default 18100), --trx-file PATH, --terminal "GUID;XPontoID;CODEMP"
        /// (repeatable).
        /// </summary>
        public static void Main(string[] args)
        {
            int port = 18100;
            List<string> terminals = new List<string>();
            string trxFile = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--trx-file": trxFile = args[i + 1]; break;
                    case "--terminal": terminals.Add(args[i + 1]); break;
                    default: throw new ArgumentException("Unknown option " + args[i]);
                }
            }
            TimeServiceStandIn service = new TimeServiceStandIn(port);
            service.Terminals.AddRange(terminals);
            service.TrxFile = trxFile;
            service.Start();
            Console.WriteLine("Time-service stand-in listening on http://127.0.0.1:" + port + "/ with " + terminals.Count + " terminals");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
