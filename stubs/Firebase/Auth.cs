// Plain in-process stand-in for the Firebase sign-in service (FirebaseAuthentication.net, namespace Firebase.Auth).
// A sign-in service is not rebuilt: an empty email or password is refused, any other pair signs in. LocalId is
// the first 28 hex digits of the SHA-1 of the lower-case email (printf '%s' EMAIL | sha1sum | cut -c1-28).
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace Firebase.Auth
{
    public class FirebaseConfig
    {
        public FirebaseConfig(string apiKey)
        {
            ApiKey = apiKey;
        }

        public string ApiKey { get; }
    }

    public class User
    {
        public string LocalId { get; set; }
    }

    public class FirebaseAuth
    {
        public string FirebaseToken { get; set; }
        public User User { get; set; }
        public DateTime ExpiresAt { get; set; }

        public bool IsExpired() => DateTime.UtcNow >= ExpiresAt;
    }

    public class FirebaseAuthLink : FirebaseAuth
    {
    }

    public class FirebaseAuthProvider
    {
        public FirebaseAuthProvider(FirebaseConfig config)
        {
        }

        public Task<FirebaseAuthLink> SignInWithEmailAndPasswordAsync(string email, string password)
        {
            if (string.IsNullOrEmpty(email) || string.IsNullOrEmpty(password))
                throw new InvalidOperationException("INVALID_LOGIN_CREDENTIALS");
            using (var sha = SHA1.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(email.ToLowerInvariant()));
                return Task.FromResult(new FirebaseAuthLink
                {
                    FirebaseToken = Guid.NewGuid().ToString("N"),
                    User = new User { LocalId = string.Concat(hash.Select(b => b.ToString("x2"))).Substring(0, 28) },
                    ExpiresAt = DateTime.UtcNow.AddHours(1)
                });
            }
        }
    }
}
