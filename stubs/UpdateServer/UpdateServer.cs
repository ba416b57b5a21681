// Stand-in for LIVE.STAND's update server, which cannot be had here: an HTTP server on 127.0.0.1
// that serves, under the address it is given (Resources.UpdateURL points at it),
//   the version list:  [{"Version": "...", "File": "<installer name>", "Signature": "<installer name>.sig"}]
//   the installer and its signature (RSA PKCS#1 v1.5 over SHA-256, the raw bytes), beside the list.
// The signature is made with a test key pair of its own, made when the server is created;
// Certificate is a self-signed X.509 certificate of its public key (DER), test data for the
// ./Resources/seldelia.crt that IBaseFunctionality.GetVerifiedFile reads; never the maker's.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace UpdateServer
{
    public class UpdateServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly RSACryptoServiceProvider key = new RSACryptoServiceProvider(2048);
        private readonly Dictionary<string, byte[]> files = new Dictionary<string, byte[]>();
        private readonly string versionListPath;
        private readonly string fileName;

        /// <summary>
        /// Serves the version list at versionListUrl (an http://127.0.0.1:port/... address) with one
        /// version whose installer is the given file, signed with this server's key.
        /// </summary>
        public UpdateServer(string versionListUrl, Version version, string fileName, byte[] installer)
        {
            var url = new Uri(versionListUrl);
            if (!IPAddress.IsLoopback(IPAddress.Parse(url.Host)))
                throw new ArgumentException("The update server stand-in listens on 127.0.0.1 only.");
            listener.Prefixes.Add($"http://127.0.0.1:{url.Port}/");
            versionListPath = url.AbsolutePath;
            this.fileName = fileName;

            var list = new JArray(new JObject
                { ["Version"] = version.ToString(), ["File"] = fileName, ["Signature"] = fileName + ".sig" });
            files[versionListPath] = Encoding.UTF8.GetBytes(list.ToString());
            files[Beside(fileName)] = installer;
            files[Beside(fileName + ".sig")] = key.SignData(installer, CryptoConfig.MapNameToOID("SHA256"));
            Certificate = SelfSignedCertificate();
        }

        /// <summary>
        /// The self-signed certificate of the server's public key, DER-encoded.
        /// </summary>
        public byte[] Certificate { get; }

        /// <summary>
        /// The paths asked for, in order.
        /// </summary>
        public List<string> Requests { get; } = new List<string>();

        public byte[] Signature => files[Beside(fileName + ".sig")];

        /// <summary>
        /// Changes one byte of the served installer; the signature stays that of the original.
        /// </summary>
        public void TamperInstaller()
        {
            var installer = (byte[]) files[Beside(fileName)].Clone();
            installer[installer.Length / 2] ^= 0x20;
            files[Beside(fileName)] = installer;
        }

        public void Start()
        {
            listener.Start();
            Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try
                    {
                        context = await listener.GetContextAsync();
                    }
                    catch (Exception)
                    {
                        return;
                    }

                    var path = context.Request.Url.AbsolutePath;
                    lock (Requests)
                        Requests.Add(path);
                    if (context.Request.HttpMethod == "GET" && files.TryGetValue(path, out var content))
                    {
                        context.Response.ContentType = "application/octet-stream";
                        context.Response.ContentLength64 = content.Length;
                        context.Response.OutputStream.Write(content, 0, content.Length);
                    }
                    else
                    {
                        context.Response.StatusCode = 404;
                    }

                    context.Response.Close();
                }
            });
        }

        public void Dispose()
        {
            listener.Close();
            key.Dispose();
        }

        private string Beside(string name) => versionListPath.Substring(0, versionListPath.LastIndexOf('/') + 1) + name;

        /// <summary>
        /// A minimal X.509 v3 certificate (DER) for CN=LIVE.STAND update test key, signed with its
        /// own key.
        /// </summary>
        private byte[] SelfSignedCertificate()
        {
            var parameters = key.ExportParameters(false);
            var sha256WithRsa = Der(0x30, Oid(1, 2, 840, 113549, 1, 1, 11), Der(0x05));
            var name = Der(0x30, Der(0x31, Der(0x30, Oid(2, 5, 4, 3),
                Der(0x0C, Encoding.UTF8.GetBytes("LIVE.STAND update test key")))));
            var validity = Der(0x30,
                Der(0x17, Encoding.ASCII.GetBytes(DateTime.UtcNow.AddDays(-1).ToString("yyMMddHHmmss") + "Z")),
                Der(0x17, Encoding.ASCII.GetBytes(DateTime.UtcNow.AddYears(1).ToString("yyMMddHHmmss") + "Z")));
            var publicKey = Der(0x30, Der(0x30, Oid(1, 2, 840, 113549, 1, 1, 1), Der(0x05)),
                Der(0x03, new byte[] { 0 }.Concat(Der(0x30, Integer(parameters.Modulus), Integer(parameters.Exponent))).ToArray()));
            var toBeSigned = Der(0x30, Der(0xA0, Integer(new byte[] { 2 })), Integer(new byte[] { 1 }),
                sha256WithRsa, name, validity, name, publicKey);
            var signature = key.SignData(toBeSigned, CryptoConfig.MapNameToOID("SHA256"));
            return Der(0x30, toBeSigned, sha256WithRsa, Der(0x03, new byte[] { 0 }.Concat(signature).ToArray()));
        }

        private static byte[] Der(byte tag, params byte[][] contents)
        {
            var content = contents.SelectMany(c => c).ToArray();
            var length = content.Length < 0x80 ? new[] { (byte) content.Length }
                : content.Length < 0x100 ? new byte[] { 0x81, (byte) content.Length }
                : new byte[] { 0x82, (byte) (content.Length >> 8), (byte) content.Length };
            return new[] { tag }.Concat(length).Concat(content).ToArray();
        }

        private static byte[] Integer(byte[] bigEndian) =>
            Der(0x02, bigEndian[0] >= 0x80 ? new byte[] { 0 }.Concat(bigEndian).ToArray() : bigEndian);

        private static byte[] Oid(params int[] arcs)
        {
            var bytes = new List<byte> { (byte) (arcs[0] * 40 + arcs[1]) };
            foreach (var arc in arcs.Skip(2))
            {
                var chunk = new List<byte> { (byte) (arc & 0x7F) };
                for (var rest = arc >> 7; rest > 0; rest >>= 7)
                    chunk.Insert(0, (byte) (0x80 | (rest & 0x7F)));
                bytes.AddRange(chunk);
            }

            return Der(0x06, bytes.ToArray());
        }
    }
}
