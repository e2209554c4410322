/*
 * Exposes to COM a method that signs the current UTC minute plus a prefixed user id with
 * HMAC-SHA1, using a URL-safe Base64 key and returning a URL-safe Base64 signature.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using System.Runtime.InteropServices;

namespace SELTEVAN
{
    [Guid("25962d3b-5502-41d8-9f8c-6665867546da"),
    ComVisible(true)]
    public interface IComInterop
    {
        [DispId(1)]
        string GetSignature(string userAccessId, string cryptoKey);
    }

    [Guid("0C216A19-E1B7-4b05-86D3-4C516BDDC042"),
    ClassInterface(ClassInterfaceType.None),
    ProgId("VELRILIN.VELRILINHelper"),
    ComVisible(true)]
    public class VELRILINHelper : IComInterop
    {
        private const string _API_PREFIX = "kgua-";

        public string GetSignature(string userAccessId, string cryptoKey)
        {
            // Minute precision means two calls give the same signature only within the same UTC
            // minute.
            string currentTime = DateTime.UtcNow.ToString("yyyyMMddHHmm");
            string userId = _API_PREFIX + userAccessId;
            ASCIIEncoding encoding = new ASCIIEncoding();

            // Restores the standard Base64 alphabet before decoding; any '=' padding must already
            // be present.
            var key = Convert.FromBase64String(cryptoKey.Replace("-", "+").Replace("_", "/"));
            byte[] text = encoding.GetBytes(currentTime + userId);
            var hmacSha1 = new HMACSHA1(key);

            // Maps the result to the URL-safe alphabet but keeps '=' padding.
            return Convert.ToBase64String(hmacSha1.ComputeHash(text)).Replace("+", "-").Replace("/", "_");
        }
    }
}
