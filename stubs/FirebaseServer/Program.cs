// Replacement for the Firebase Realtime Database server, which no registry serves. It holds the JSON tree in
// memory and answers the REST and event-stream protocol of shared/PROJECT.md, on 127.0.0.1 only.
// Start: mono FirebaseServer.exe PORT [seed.json]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace FirebaseServer
{
    internal static class Program
    {
        private static readonly object Sync = new object();
        private static readonly List<Listener> Listeners = new List<Listener>();
        private static JObject root = new JObject();
        private static long pushCount;

        private class Listener
        {
            public string[] Path;
            public JToken Last;
            public HttpListenerResponse Response;
        }

        private static void Main(string[] args)
        {
            if (args.Length > 1) root = Clean(JToken.Parse(File.ReadAllText(args[1]))) as JObject ?? new JObject();
            var http = new HttpListener();
            http.Prefixes.Add($"http://127.0.0.1:{int.Parse(args[0])}/");
            http.Start();
            Console.WriteLine("Firebase stub server listening on " + http.Prefixes.First());
            while (true)
            {
                var context = http.GetContext();
                Task.Run(() => Handle(context));
            }
        }

        private static void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            // The query string, auth token included, is cut from the path, and no request is
            // refused for its token, unlike Firebase, which checks the token against the
            // database's rules.
            var parts = request.RawUrl.Split('?')[0];
            var path = parts.Substring(0, parts.Length - (parts.EndsWith(".json") ? 5 : 0))
                .Split('/').Where(s => s.Length > 0).Select(Uri.UnescapeDataString).ToArray();
            try
            {
                var body = new StreamReader(request.InputStream).ReadToEnd();
                if (request.HttpMethod == "GET" && (request.Headers["Accept"] ?? "").Contains("text/event-stream"))
                {
                    Subscribe(path, context.Response);
                    return;
                }
                string answer;
                lock (Sync)
                {
                    JToken result;
                    switch (request.HttpMethod)
                    {
                        case "GET":
                            // Only orderBy="$key" is honoured, together with limitToFirst; any
                            // other orderBy, limitToLast or range parameter returns the node
                            // unfiltered, where Firebase would filter or refuse the query.
                            result = Filter(Get(path), request.QueryString["orderBy"], request.QueryString["limitToFirst"]);
                            break;
                        case "PUT":
                            Set(path, Clean(JToken.Parse(body)));
                            result = Get(path);
                            break;
                        case "PATCH":
                            // Each key becomes one path segment, so a key a/b is stored as a child
                            // named a/b, unlike Firebase, which treats slashes in PATCH keys as
                            // deeper paths.
                            foreach (var child in ((JObject)JToken.Parse(body)).Properties())
                                Set(path.Concat(new[] { child.Name }).ToArray(), Clean(child.Value));
                            // The answer is the whole node after the update, where Firebase
                            // answers a PATCH with the data sent.
                            result = Get(path);
                            break;
                        case "POST":
                            var key = "-" + DateTime.UtcNow.Ticks.ToString("x15") + (++pushCount).ToString("x5");
                            Set(path.Concat(new[] { key }).ToArray(), Clean(JToken.Parse(body)));
                            result = new JObject { ["name"] = key };
                            break;
                        case "DELETE":
                            Set(path, null);
                            result = null;
                            break;
                        default:
                            throw new InvalidOperationException("method not allowed");
                    }
                    if (request.HttpMethod != "GET") Notify();
                    answer = result == null ? "null" : result.ToString(Formatting.None);
                }
                Reply(context.Response, 200, answer);
            }
            catch (Exception ex)
            {
                Reply(context.Response, 400, new JObject { ["error"] = ex.Message }.ToString(Formatting.None));
            }
        }

        private static void Reply(HttpListenerResponse response, int status, string json)
        {
            var data = Encoding.UTF8.GetBytes(json);
            response.StatusCode = status;
            response.ContentType = "application/json; charset=utf-8";
            response.ContentLength64 = data.Length;
            response.OutputStream.Write(data, 0, data.Length);
            response.Close();
        }

        private static JToken Get(string[] path)
        {
            JToken node = root;
            foreach (var part in path)
                node = (node as JObject)?[part];
            return node;
        }

        /// <summary>Replaces the value at path; null removes it, and parents left empty go too.</summary>
        private static void Set(string[] path, JToken value)
        {
            if (path.Length == 0)
            {
                root = value as JObject ?? new JObject();
                return;
            }
            var parents = new List<JObject> { root };
            foreach (var part in path.Take(path.Length - 1))
            {
                var parent = parents.Last();
                if (!(parent[part] is JObject next)) parent[part] = next = new JObject();
                parents.Add(next);
            }
            if (value == null) parents.Last().Remove(path.Last());
            else parents.Last()[path.Last()] = value;
            for (var i = parents.Count - 1; i > 0 && !parents[i].HasValues; i--)
                parents[i - 1].Remove(path[i - 1]);
        }

        /// <summary>Drops nulls and empty objects and stores {".sv":"timestamp"} as the server's time.</summary>
        private static JToken Clean(JToken token)
        {
            if (token is JObject obj)
            {
                if (obj.Count == 1 && (string)obj[".sv"] == "timestamp")
                    return new JValue(DateTimeOffset.UtcNow.ToUnixTimeMilliseconds());
                var clean = new JObject();
                foreach (var child in obj.Properties())
                {
                    var value = Clean(child.Value);
                    if (value != null) clean[child.Name] = value;
                }
                return clean.HasValues ? clean : null;
            }
            return token.Type == JTokenType.Null ? null : token.DeepClone();
        }

        private static JToken Filter(JToken node, string orderBy, string limitToFirst)
        {
            if (orderBy != "\"$key\"" || !(node is JObject obj)) return node;
            var children = obj.Properties().OrderBy(p => p.Name, StringComparer.Ordinal).AsEnumerable();
            if (int.TryParse(limitToFirst, out var limit)) children = children.Take(limit);
            var result = new JObject(children.Select(p => new JProperty(p.Name, p.Value)));
            return result.HasValues ? result : null;
        }

        private static void Subscribe(string[] path, HttpListenerResponse response)
        {
            response.ContentType = "text/event-stream";
            response.SendChunked = true;
            lock (Sync)
            {
                var listener = new Listener { Path = path, Response = response, Last = Get(path)?.DeepClone() };
                if (Send(listener, "/", listener.Last)) Listeners.Add(listener);
            }
        }

        /// <summary>After a write, each stream gets one put per direct child of its node that changed.</summary>
        private static void Notify()
        {
            foreach (var listener in Listeners.ToList())
            {
                var now = Get(listener.Path);
                var sent = true;
                if ((listener.Last ?? new JObject()) is JObject before && (now ?? new JObject()) is JObject after)
                {
                    // A PATCH reaches streams as one put for each changed child, where Firebase
                    // sends a single patch event.
                    foreach (var key in before.Properties().Select(p => p.Name).Union(after.Properties().Select(p => p.Name)).ToList())
                        if (sent && !JToken.DeepEquals(before[key], after[key]))
                            sent = Send(listener, "/" + key, after[key]);
                }
                else if (!JToken.DeepEquals(listener.Last, now))
                {
                    sent = Send(listener, "/", now);
                }
                listener.Last = now?.DeepClone();
                if (!sent) Listeners.Remove(listener);
            }
        }

        private static bool Send(Listener listener, string path, JToken data)
        {
            var message = new JObject { ["path"] = path, ["data"] = data ?? JValue.CreateNull() };
            var bytes = Encoding.UTF8.GetBytes("event: put\ndata: " + message.ToString(Formatting.None) + "\n\n");
            try
            {
                listener.Response.OutputStream.Write(bytes, 0, bytes.Length);
                listener.Response.OutputStream.Flush();
                return true;
            }
            catch (Exception)
            {
                listener.Response.Abort();
                return false;
            }
        }
    }
}
