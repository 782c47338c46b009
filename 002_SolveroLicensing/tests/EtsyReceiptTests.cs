/*
 * Runs LicenseGate's private Etsy receipt activation through ActivationTests.Refusal, passing the
 * product, a settings object and a receipt number. Each settings object comes from LicenseGate's
 * nested OnlineSettings.Load, reached by reflection. It is loaded either from a temporary XML file
 * holding the given ApiUrl and EtsyOrderApiUrl, or from solvero-online.xml in the nearest stubs
 * folder. The cases cover receipt checks, a missing order address, the server's reply and a failed
 * connection.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace Solvero.Licensing.Tests
{
    // Calls what the Activate Online button of the Etsy receipt window calls, with the settings read
    // as LicenseGate reads solvero-online.xml. The licence server stand-in of stubs/ runs on
    // 127.0.0.1:8090 (the test command starts it) and refuses every receipt.
    public class EtsyReceiptTests
    {
        private static object Settings(string path)
        {
            var type = typeof(LicenseGate).GetNestedType("OnlineSettings", BindingFlags.NonPublic);
            return type.GetMethod("Load").Invoke(null, new object[] { path });
        }

        private static object Settings(string apiUrl, string etsyOrderApiUrl)
        {
            // The file is deleted straight after Load, so the returned object must already hold
            // every value the test needs.
            var path = Path.GetTempFileName();
            File.WriteAllText(path, "<SolveroOnline><ActivationMode>EtsyReceipt</ActivationMode><ApiUrl>" + apiUrl +
                                    "</ApiUrl><EtsyOrderApiUrl>" + etsyOrderApiUrl + "</EtsyOrderApiUrl></SolveroOnline>");
            var settings = Settings(path);
            File.Delete(path);
            return settings;
        }

        private static string Refusal(object settings, string receipt)
        {
            return ActivationTests.Refusal("TryActivateWithEtsyReceipt", "SolveroExample", settings, receipt);
        }

        private static string StubSettingsPath()
        {
            var folder = AppDomain.CurrentDomain.BaseDirectory;
            // Climbs parent folders until one contains stubs; TrimEnd drops BaseDirectory's
            // trailing separator so that GetDirectoryName returns the parent, e.g.
            // ".../bin/Debug/" becomes ".../bin". If no folder above has stubs, the folder becomes
            // null and Path.Combine throws.
            while (!Directory.Exists(Path.Combine(folder, "stubs")))
            {
                folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar));
            }
            return Path.Combine(folder, "stubs", "solvero-online.xml");
        }

        [Theory]
        [InlineData(" ", "Enter the Etsy receipt number from the purchase.")]
        [InlineData("12a45", "The Etsy receipt number should contain numbers only.")]
        public void TheReceiptNumberIsCheckedFirst(string receipt, string message)
        {
            // A check address is set, yet blank and non-numeric receipts still get these messages.
            Assert.Equal(message, Refusal(Settings("http://127.0.0.1:8090/check.php", ""), receipt));
        }

        [Theory]
        [InlineData("")]
        [InlineData("http://127.0.0.1:8090/status.php")]
        public void WithoutAnOrderAddressNothingIsAsked(string apiUrl)
        {
            // Both an empty ApiUrl and a status address give the same message, so only
            // EtsyOrderApiUrl decides this case.
            Assert.Equal("This program is missing the Etsy activation server address.", Refusal(Settings(apiUrl, ""), "12345"));
        }

        [Fact]
        public void TheServersRefusalIsTheMessage()
        {
            // The expected text is the server's own reply, shown unchanged as the message.
            Assert.Equal("etsy_order.php refused: this licence server stand-in accepts no activation.",
                Refusal(Settings(StubSettingsPath()), "12345"));
        }

        [Fact]
        public void AnUnreachableServerIsReported()
        {
            // Nothing is expected to answer at this address; only the prefix is fixed because the
            // rest of the message comes from the failure.
            Assert.StartsWith("The Etsy activation check failed: ", Refusal(Settings("", "http://127.0.0.1:9/etsy_order.php"), "12345"));
        }
    }
}
