// Stand-in for the deeSK desk-sharing service ("Seltevan" in the texts), which cannot be had here:
// a small HTTP + JSON server on 127.0.0.1 at the port it is given, speaking what
// Live.Stand.ViewModel.Managers.DeeskManager sends. Every path starts with the instance name:
//   POST {instance}/login                     {"email","password"} -> {"token"}
//   POST {instance}/desks/{serial}/checkin    checks the desk in for the token's user
//   POST {instance}/desks/{serial}/checkout   {"email"}: checks the desk out if that user holds it
//   GET  {instance}/desks/{serial}            -> {"checkedInBy": email or null}
//   PUT  {instance}/memorypositions           a MemoryPosition, kept per user
// Unknown instance: 404; wrong email or password, or a missing token: 401; a desk held by another
// user: 409; a memory position outside its limits: 400.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Deesk.Domain.Entities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DeeskServer
{
    /// <summary>
    /// Keeps all state in in-memory dictionaries keyed by "instance/" plus an email or serial
    /// number, with emails stored lower-cased, and guards them with one lock that is shared by the
    /// setup and inspection methods and by request handling. Start runs a background loop that
    /// answers requests one at a time. Each request has its body read as JSON, its path split into
    /// unescaped segments and "Bearer " removed from its Authorization header before Handle picks
    /// the status and answer under the lock. Any exception along the way gives 400 with an empty
    /// body.
    /// </summary>
    public class DeeskServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly object sync = new object();
        private readonly Dictionary<string, Dictionary<string, string>> passwords = new Dictionary<string, Dictionary<string, string>>();
        private readonly Dictionary<string, string> usersByToken = new Dictionary<string, string>();
        private readonly Dictionary<string, string> desks = new Dictionary<string, string>();
        private readonly Dictionary<string, SortedDictionary<int, int>> memoryPositions = new Dictionary<string, SortedDictionary<int, int>>();

        public DeeskServer(int port)
        {
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        }

        public void AddUser(string instance, string email, string password)
        {
            lock (sync)
            {
                if (!passwords.ContainsKey(instance))
                    passwords[instance] = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                passwords[instance][email] = password;
            }
        }

        /// <summary>
        /// The email of the user who holds the desk, or null.
        /// </summary>
        public string CheckedInUser(string instance, string serialNumber)
        {
            lock (sync)
                return desks.TryGetValue(instance + "/" + serialNumber, out var email) ? email : null;
        }

        /// <summary>
        /// The user's memory positions as index -> height in cm.
        /// </summary>
        public IDictionary<int, int> MemoryPositions(string instance, string email)
        {
            lock (sync)
                return memoryPositions.TryGetValue(instance + "/" + email.ToLowerInvariant(), out var positions)
                    ? new Dictionary<int, int>(positions)
                    : new Dictionary<int, int>();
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

                    Answer(context);
                }
            });
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void Answer(HttpListenerContext context)
        {
            var status = 200;
            JObject answer = null;
            try
            {
                string body;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    body = reader.ReadToEnd();
                var request = body.Length > 0 ? JObject.Parse(body) : new JObject();
                var path = context.Request.Url.AbsolutePath.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
                var token = (context.Request.Headers["Authorization"] ?? string.Empty).Replace("Bearer ", string.Empty);
                lock (sync)
                    status = Handle(context.Request.HttpMethod, path, token, request, out answer);
            }
            catch (Exception)
            {
                status = 400;
            }

            var bytes = Encoding.UTF8.GetBytes(answer?.ToString(Formatting.None) ?? string.Empty);
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        private int Handle(string method, string[] path, string token, JObject request, out JObject answer)
        {
            answer = null;
            if (!passwords.TryGetValue(path[0], out var users))
                return 404;
            var instance = path[0];

            if (method == "POST" && path.Length == 2 && path[1] == "login")
            {
                var email = (string) request["email"] ?? string.Empty;
                if (!users.TryGetValue(email, out var password) || password != (string) request["password"])
                    return 401;

                var newToken = Guid.NewGuid().ToString("N");
                usersByToken[newToken] = instance + "/" + email.ToLowerInvariant();
                answer = new JObject { ["token"] = newToken };
                return 200;
            }

            // Everything else is for a signed-in user of this instance.
            if (!usersByToken.TryGetValue(token, out var user) || !user.StartsWith(instance + "/"))
                return 401;
            var userEmail = user.Substring(instance.Length + 1);

            if (path.Length >= 3 && path[1] == "desks")
            {
                var desk = instance + "/" + path[2];
                desks.TryGetValue(desk, out var holder);
                if (method == "GET" && path.Length == 3)
                {
                    answer = new JObject { ["checkedInBy"] = holder };
                    return 200;
                }

                if (method == "POST" && path.Length == 4 && path[3] == "checkin")
                {
                    if (holder != null && holder != userEmail)
                        return 409;
                    desks[desk] = userEmail;
                    return 200;
                }

                if (method == "POST" && path.Length == 4 && path[3] == "checkout")
                {
                    if (holder == null || holder != ((string) request["email"])?.ToLowerInvariant())
                        return 409;
                    desks.Remove(desk);
                    return 200;
                }
            }

            if (method == "PUT" && path.Length == 2 && path[1] == "memorypositions")
            {
                var position = request.ToObject<MemoryPosition>();
                if (position.Index < 1 || position.HeightInCentimeter < 50 || position.HeightInCentimeter > 150)
                    return 400;
                if (!memoryPositions.ContainsKey(user))
                    memoryPositions[user] = new SortedDictionary<int, int>();
                memoryPositions[user][position.Index] = position.HeightInCentimeter;
                return 200;
            }

            return 404;
        }
    }
}
