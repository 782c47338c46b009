/*
 * Drives LicenseGate's private activation check through reflection and asserts the exact refusal
 * message for each kind of bad code. Code and License build the codes as a prefix followed by
 * Base64 of UTF-8 XML. Each case changes one thing: unreadable Base64, text that is not XML, wrong
 * product, wrong machine, a past expiry, or a bad signature. Refusal is internal so that the Etsy
 * receipt tests can reuse it.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Text;
using Xunit;

namespace Solvero.Licensing.Tests
{
    // Calls what the Activate buttons of the activation windows call. Nothing here is a valid
    // activation, so nothing is saved.
    public class ActivationTests
    {
        private const string ProductId = "SolveroExample";

        // Calls LicenseGate's private Try... method, which must refuse, and returns its message.
        internal static string Refusal(string method, params object[] args)
        {
            // The appended null fills the method's last parameter, the message; Invoke writes that
            // out value back into this array, which is why the message is read from the array's
            // last element afterwards.
            var all = args.Concat(new object[] { null }).ToArray();
            var activated = (bool)typeof(LicenseGate).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, all);
            Assert.False(activated);
            return (string)all[all.Length - 1];
        }

        private static string Code(string prefix, string xml)
        {
            // For example, prefix "SOLVERO-" and xml "not xml" give "SOLVERO-bm90IHhtbA==".
            return prefix + Convert.ToBase64String(Encoding.UTF8.GetBytes(xml));
        }

        /// <summary>
        /// Only product, machine and expiry vary; the customer name and Signature element are fixed
        /// in every licence built here.
        /// </summary>
        private static string License(string product, string machine, string expires)
        {
            return "<SolveroLicense><ProductId>" + product + "</ProductId><CustomerName>Test</CustomerName>" +
                   "<MachineId>" + machine + "</MachineId><ExpiresOnUtc>" + expires + "</ExpiresOnUtc>" +
                   "<Signature>AAAA</Signature></SolveroLicense>";
        }

        [Fact]
        public void AnUnreadableCodeIsRefused()
        {
            Assert.Equal("The activation code could not be read. Please paste the full code exactly as it was sent.",
                Refusal("TryActivate", ProductId, "SOLVERO-not base64!"));
        }

        [Theory]
        [InlineData("SOLVERO-", "not xml", "The activation code is not valid.")]
        [InlineData("", "<SolveroLicense><ProductId>OtherProduct</ProductId></SolveroLicense>", "This activation is for a different product.")]
        [InlineData("", "<SolveroLicense><ProductId>SolveroExample</ProductId><MachineId>OtherMachine</MachineId></SolveroLicense>", "This activation is for a different computer.")]
        public void ALicenseForSomethingElseIsRefused(string prefix, string xml, string message)
        {
            Assert.Equal(message, Refusal("TryActivate", ProductId, Code(prefix, xml)));
        }

        [Fact]
        public void AnExpiredLicenseIsRefused()
        {
            // The expected date comes from ToShortDateString, so it follows the culture the tests
            // run under.
            Assert.Equal("This activation expired on " + new DateTime(2020, 1, 1).ToShortDateString() + ".",
                Refusal("TryActivate", ProductId, Code("SOLVERO-", License(ProductId, "*", "2020-01-01T12:00:00Z"))));
        }

        [Fact]
        public void ALicenseWithABadSignatureIsRefused()
        {
            // Product and machine "*" with an empty expiry are expected to get past the earlier
            // checks, which leaves the signature as the reason.
            Assert.Equal("The activation signature is not valid.",
                Refusal("TryActivate", ProductId, Code("SOLVERO-", License("*", "*", ""))));
        }
    }
}
