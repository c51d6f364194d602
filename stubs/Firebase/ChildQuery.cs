// Stand-in for the queries of the FirebaseDatabase.net client (namespace Firebase.Database.Query), which no
// registry here serves. Each call asks the auth token factory first and sends the token as ?auth=.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Firebase.Database.Streaming;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Firebase.Database.Query
{
    public class FirebaseQuery
    {
        private static long pushCount;
        internal readonly FirebaseClient Client;
        internal readonly string Path;
        internal readonly string Filter;

        internal FirebaseQuery(FirebaseClient client, string path, string filter)
        {
            Client = client;
            Path = path;
            Filter = filter;
        }

        public FirebaseQuery LimitToFirst(int count) => new FirebaseQuery(Client, Path, Filter + "&limitToFirst=" + count);

        public async Task<T> OnceSingleAsync<T>() => JsonConvert.DeserializeObject<T>(await Send(HttpMethod.Get, null));

        internal async Task<string> BuildUrl()
        {
            var query = new List<string>();
            if (Client.Options.AuthTokenAsyncFactory != null)
                query.Add("auth=" + Uri.EscapeDataString(await Client.Options.AuthTokenAsyncFactory()));
            if (Filter != null) query.Add(Filter.TrimStart('&'));
            var url = Client.BaseUrl + "/" + string.Join("/", Path.Split('/').Select(Uri.EscapeDataString)) + ".json";
            return query.Count == 0 ? url : url + "?" + string.Join("&", query);
        }

        internal async Task<string> Send(HttpMethod method, object body, bool hasBody = false)
        {
            var request = new HttpRequestMessage(method, await BuildUrl());
            if (hasBody) request.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
            using (var response = await FirebaseClient.Http.SendAsync(request))
            {
                var text = await response.Content.ReadAsStringAsync();
                // A failed call throws HttpRequestException in this stub, whereas the library
                // throws FirebaseException.
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException($"{method} {Path}: {(int)response.StatusCode} {text}");
                return text;
            }
        }

        /// <summary>
        /// Keys here are a dash, 15 hex digits of clock ticks and 5 hex digits of a process-wide
        /// counter, 21 characters in all; Firebase push keys are 20 characters from a 64-character
        /// alphabet.
        /// </summary>
        internal static string NewKey() =>
            "-" + DateTime.UtcNow.Ticks.ToString("x15") + Interlocked.Increment(ref pushCount).ToString("x5");
    }

    public class ChildQuery : FirebaseQuery
    {
        internal ChildQuery(FirebaseClient client, string path) : base(client, path, null)
        {
        }

        public ChildQuery Child(string name) => new ChildQuery(Client, Path + "/" + name);

        public FirebaseQuery OrderByKey() => new FirebaseQuery(Client, Path, "orderBy=" + Uri.EscapeDataString("\"$key\""));

        public async Task<IReadOnlyCollection<FirebaseObject<T>>> OnceAsync<T>()
        {
            var node = JsonConvert.DeserializeObject<JToken>(await Send(HttpMethod.Get, null)) as JObject;
            if (node == null) return new List<FirebaseObject<T>>();
            return node.Properties().Select(p => new FirebaseObject<T>(p.Name, p.Value.ToObject<T>())).ToList();
        }

        public Task PutAsync(object obj) => Send(HttpMethod.Put, obj, true);

        public Task PatchAsync(object obj) => Send(new HttpMethod("PATCH"), obj, true);

        public Task PostAsync(object obj, bool generateKeyOffline = true) =>
            generateKeyOffline ? Child(NewKey()).PutAsync(obj) : Send(HttpMethod.Post, obj, true);

        public Task DeleteAsync() => Send(HttpMethod.Delete, null);

        public IObservable<FirebaseEvent<T>> AsObservable<T>() => new FirebaseObservable<T>(this);
    }
}
