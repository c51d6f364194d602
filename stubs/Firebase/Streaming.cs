// Stand-in for the event streaming of the FirebaseDatabase.net client (namespace Firebase.Database.Streaming),
// which no registry here serves. It reads the server's text/event-stream and gives one event per direct child.
using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Firebase.Database.Query;
using Newtonsoft.Json.Linq;

namespace Firebase.Database.Streaming
{
    public enum FirebaseEventType
    {
        InsertOrUpdate,
        Delete
    }

    public class FirebaseEvent<T>
    {
        public FirebaseEvent(string key, T obj, FirebaseEventType eventType)
        {
            Key = key;
            Object = obj;
            EventType = eventType;
        }

        public string Key { get; }
        public T Object { get; }
        public FirebaseEventType EventType { get; }
    }

    internal class FirebaseObservable<T> : IObservable<FirebaseEvent<T>>
    {
        private readonly FirebaseQuery query;

        public FirebaseObservable(FirebaseQuery query)
        {
            this.query = query;
        }

        public IDisposable Subscribe(IObserver<FirebaseEvent<T>> observer)
        {
            var cancel = new CancellationTokenSource();
            Task.Run(() => Listen(observer, cancel.Token));
            return new Subscription(cancel);
        }

        private sealed class Subscription : IDisposable
        {
            private readonly CancellationTokenSource cancel;

            public Subscription(CancellationTokenSource cancel)
            {
                this.cancel = cancel;
            }

            public void Dispose() => cancel.Cancel();
        }

        private async Task Listen(IObserver<FirebaseEvent<T>> observer, CancellationToken token)
        {
            while (!token.IsCancellationRequested)
            {
                try
                {
                    var request = new HttpRequestMessage(HttpMethod.Get, await query.BuildUrl());
                    request.Headers.Accept.ParseAdd("text/event-stream");
                    using (var response = await FirebaseClient.StreamHttp.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, token))
                    using (token.Register(response.Dispose))
                    {
                        response.EnsureSuccessStatusCode();
                        var reader = new StreamReader(await response.Content.ReadAsStreamAsync());
                        string eventName = null, line;
                        while ((line = await reader.ReadLineAsync()) != null && !token.IsCancellationRequested)
                        {
                            // Only put events are acted on, and patch, keep-alive, cancel and
                            // auth_revoked are passed over; the library's subscription also
                            // applies patch events.
                            if (line.StartsWith("event:")) eventName = line.Substring(6).Trim();
                            else if (line.StartsWith("data:") && eventName == "put") Dispatch(observer, JObject.Parse(line.Substring(5)));
                        }
                    }
                }
                catch (Exception)
                {
                    // The stream is opened again below, as long as the subscription lives.
                }
                if (!token.IsCancellationRequested) await Task.Delay(1000).ConfigureAwait(false);
            }
        }

        private static void Dispatch(IObserver<FirebaseEvent<T>> observer, JObject message)
        {
            var path = ((string)message["path"]).Trim('/');
            var data = message["data"];
            if (path.Length > 0)
                Emit(observer, path.Split('/')[0], data);
            else if (data is JObject node)
                foreach (var child in node.Properties()) Emit(observer, child.Name, child.Value);
        }

        private static void Emit(IObserver<FirebaseEvent<T>> observer, string key, JToken value)
        {
            if (value == null || value.Type == JTokenType.Null)
            {
                observer.OnNext(new FirebaseEvent<T>(key, default(T), FirebaseEventType.Delete));
                return;
            }
            T obj;
            try
            {
                obj = value.ToObject<T>();
            }
            catch (Exception)
            {
                return; // a child that does not convert is skipped
            }
            observer.OnNext(new FirebaseEvent<T>(key, obj, FirebaseEventType.InsertOrUpdate));
        }
    }
}
