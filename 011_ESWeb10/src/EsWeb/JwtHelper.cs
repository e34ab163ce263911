/*
 * Issues and checks HS256 JSON Web Tokens signed with one process-wide secret. CreateToken
 * serializes a fixed header and the payload to JSON, base64url-encodes each part, and appends an
 * HMAC-SHA256 of "header.payload". VefifyToken splits a token, checks the header, recomputes that
 * HMAC and only then deserializes the payload. The secret comes from the JWTSecret setting; when
 * that is empty, 32 random bytes are made once and cached for the process, so tokens signed with
 * them fail after a restart.
 */
using System;
using System.Text;
using Newtonsoft.Json;
using System.Security.Cryptography;

namespace EsWeb
{
    public class JwtHelper
    {
        /// <summary>
        /// Cached key text; it stays null until the first GetJWTSecret call fills it.
        /// </summary>
        static string secret;

        private static string GetJWTSecret()
        {
            if (secret == null)
            {
                var configured = Util.GetSetting("JWTSecret", "");
                if (string.IsNullOrEmpty(configured))
                {
                    // With no configured value, 32 random bytes become 44 base64 characters, and
                    // the UTF-8 bytes of that text are the HMAC key.
                    var key = new byte[32];
                    using (var rng = RandomNumberGenerator.Create())
                    {
                        rng.GetBytes(key);
                    }
                    configured = Convert.ToBase64String(key);
                }
                secret = configured;
            }
            return secret;
        }

        public static string CreateToken<T>(T payload)
        {
            var token = Encode(JwtHeader.Default) + "." + Encode(payload);

            var sha256 = new HMACSHA256(Encoding.UTF8.GetBytes(GetJWTSecret()));
            var hash = sha256.ComputeHash(Encoding.UTF8.GetBytes(token));

            token += "." + Encode(hash);
            return token;
        }

        private static string Encode(object obj)
        {
            var json = JsonConvert.SerializeObject(obj);
            return Encode(Encoding.UTF8.GetBytes(json));
        }

        private static string Encode(byte[] buff)
        {
            var base64 = Convert.ToBase64String(buff);
            // Base64url without padding: a 32-byte HMAC gives 44 base64 characters here, and 43
            // once the trailing '=' is trimmed.
            return base64.Replace("+", "-").Replace("/", "_").TrimEnd(new char[] { '=' });
        }


        private static T Decode<T>(string b64)
        {
            // Puts back the padding Encode strips: a 22-character segment has remainder 2 and gets
            // "==". Remainder 1 is never valid base64, so FromBase64String throws.
            var mod = b64.Length % 4;
            var base64 = b64.Replace("-", "+").Replace("_", "/");
            if (mod > 0)
            {
                base64 = base64 + "".PadRight(4 - mod, '=');
            }
            var json = Encoding.UTF8.GetString(Convert.FromBase64String(base64));
            return JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>
        /// Returns null when the token is null, lacks three parts, has another typ or alg, or has a
        /// different signature, or when decoding throws.
        /// </summary>
        public static T VefifyToken<T>(string token) where T : class
        {
            try
            {
                var arr = token.Split(new char[] { '.' });
                if (arr.Length != 3)
                    return null;

                var header = Decode<JwtHeader>(arr[0]);
                if (header.typ != JwtHeader.Default.typ || header.alg != JwtHeader.Default.alg)
                    return null;

                var sha256 = new HMACSHA256(Encoding.UTF8.GetBytes(GetJWTSecret()));
                var hash = sha256.ComputeHash(Encoding.UTF8.GetBytes(arr[0] + "." + arr[1]));
                if (Encode(hash) != arr[2])
                {
                    return null;
                }

                return Decode<T>(arr[1]);
            }
            catch
            {
                return default(T);
            }
        }

        class JwtHeader
        {
            public string typ;
            public string alg;

            public static JwtHeader Default = new JwtHeader { typ = "JWT", alg = "HS256" };

        }
    }
}
