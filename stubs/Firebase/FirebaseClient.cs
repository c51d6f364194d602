// Stand-in for the FirebaseDatabase.net client (namespace Firebase.Database), which no registry here serves.
// It holds only the members FireBridge calls and speaks the REST protocol of the stub server in stubs/FirebaseServer.
using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Firebase.Database.Query;
using Newtonsoft.Json;

namespace Firebase.Database
{
    public class FirebaseOptions
    {
        public Func<Task<string>> AuthTokenAsyncFactory { get; set; }
    }

    public class FirebaseClient
    {
        internal static readonly HttpClient Http;
        internal static readonly HttpClient StreamHttp;
        internal readonly string BaseUrl;
        internal readonly FirebaseOptions Options;

        static FirebaseClient()
        {
            // Event streams hold their connections open, so the default of two per host would starve other calls.
            ServicePointManager.DefaultConnectionLimit = 1000;
            Http = new HttpClient();
            StreamHttp = new HttpClient { Timeout = Timeout.InfiniteTimeSpan };
        }

        public FirebaseClient(string baseUrl, FirebaseOptions options)
        {
            BaseUrl = baseUrl.TrimEnd('/');
            Options = options ?? new FirebaseOptions();
        }

        public ChildQuery Child(string name) => new ChildQuery(this, name);
    }

    public class FirebaseObject<T>
    {
        public FirebaseObject(string key, T obj)
        {
            Key = key;
            Object = obj;
        }

        public string Key { get; }
        public T Object { get; }
    }

    /// <summary>Written as {".sv":"timestamp"}; the server stores its own time in milliseconds since 1970.</summary>
    public class ServerTimestamp
    {
        [JsonProperty(".sv")]
        public string Sv { get; } = "timestamp";
    }
}
