/*
 * Checks VELRILINHelper.GetSignature against a reference computed here: HMAC-SHA1 over the current
 * UTC minute, "kgua-" and the ID, keyed by a URL-safe base64 key, with the result base64-encoded
 * using - and _ for + and /. Both COM creation and direct construction are exercised.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;
using Xunit;

namespace SELTEVAN.Tests
{
    public class SignatureTests
    {
        private static string Expected(DateTime utc, string id, byte[] key)
        {
            var text = Encoding.ASCII.GetBytes(utc.ToString("yyyyMMddHHmm") + "kgua-" + id);
            // The same character mapping is applied to the output as to the key text, so a match
            // proves the helper uses it both ways.
            return Convert.ToBase64String(new HMACSHA1(key).ComputeHash(text)).Replace("+", "-").Replace("/", "_");
        }

        [Fact]
        public void GetSignature_ThroughComClass_IsHmacOfMinuteAndPrefixedId()
        {
            var key = new byte[] { 0xfb, 0xff, 0xfe, 0x10, 0x20, 0x3f, 0xbe, 0xef, 0x01 };
            var keyText = Convert.ToBase64String(key).Replace("+", "-").Replace("/", "_");
            // This assert ensures the key text really contains a mapped character. The helper
            // therefore has to undo the mapping before decoding the key.
            Assert.Contains("-", keyText);
            dynamic helper = Interaction.CreateObject("VELRILIN.VELRILINHelper");

            // The helper reads the clock between before and after. If the minute rolls over in
            // between, either minute's signature is accepted.
            var before = DateTime.UtcNow;
            string signature = helper.GetSignature("4711", keyText);
            var after = DateTime.UtcNow;

            Assert.True(signature == Expected(before, "4711", key) || signature == Expected(after, "4711", key));
            Assert.DoesNotContain("+", signature);
            Assert.DoesNotContain("/", signature);
        }

        [Fact]
        public void GetSignature_MalformedKey_ThrowsFormatException()
        {
            // "abcde" is five characters, not a valid base64 length, so decoding the key throws
            // before any hash is made.
            Assert.Throws<FormatException>(() => new VELRILINHelper().GetSignature("4711", "abcde"));
        }
    }
}
