/*
 * Gates program start-up on a local activation. Check validates a signed license XML file, or
 * failing that a machine-bound receipt activation record; if neither is valid it shows a modal
 * activation dialog, and then either restarts the process after a successful activation or exits
 * with a non-zero code. A license passes only when its product and machine fields match (or are
 * "*"), its optional expiry has not passed, and its RSA SHA-256 signature over a newline-joined
 * payload verifies against the embedded public key. After a valid license, an optional online
 * check reads solvero-online.xml, resolves an account code and calls a web endpoint with the
 * machine code; the reply may lead to a warning, an exit, or an offer to download a hash-verified
 * update. A truncated SHA-256 of WMI hardware values ties license files, receipt records and
 * DPAPI-protected trusted-activation records to one computer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Management;
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using System.Windows.Forms;
using System.Xml;

namespace Solvero.Licensing
{
    /// <summary>
    /// Static entry point plus private helpers and dialogs; the caller only needs Check (and
    /// GetMachineCode to display the site code), everything else is reached from Check or from the
    /// dialogs it opens.
    /// </summary>
    public static class LicenseGate
    {
        /// <summary>
        /// RSA public key in the XML form read by RSACryptoServiceProvider.FromXmlString; Verify
        /// loads it for every signature check, so licenses must be signed with the matching private
        /// key or every license fails.
        /// </summary>
        private const string PublicKeyXml =
            "<RSAKeyValue><Modulus>nrIRlHJ/SMU6drB0WJ29PRfrn7I3jTpC1v8fVg4XZrMyxJtdalvc5PnvEUsxsOhKHUqNY89UssQAJzvkx9HY62L5ZCogLlXtj79wdAdh7yWi0mooeOC6gcFQy0O03pO7mbM33BgLCpIuAyhjgQuEgj9JK1b79iBI+zBo8U3aJ06dmia8DtwFX44LyiQUftQy6RBYZRKguPIEyhhqe/OZhtgdz9oSqqALqc1D+zEk6YagvC8hkO7mTnPALS5Y/jlgudhVNVTT/0rHkCamG4dgCSWgdN28xPgw8ej5xPpLvMKLhUhgaVI4ADxlNVHgZq7o6uxJv8rX+ynzBIbyfgUAFQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";

        /// <summary>
        /// Call once at start-up, on the UI thread, before the main form: it returns only when the
        /// license is valid, otherwise it ends the process. Exit codes: 100 when the activation
        /// dialog is closed without activating, 101 when anything throws, and 0 through
        /// RestartCurrentProcess after a successful activation.
        /// </summary>
        public static void Check(string productId)
        {
            // Any exception from validation, dialogs or the online check lands in the catch below
            // and stops the program with code 101.
            try
            {
                // Settings are loaded before validation only to choose which activation dialog to
                // show; a missing or unreadable settings file yields null and the code-paste
                // dialog is used.
                var onlineSettings = LoadOnlineSettingsOrNull();
                var result = Validate(productId);
                if (result.Valid)
                {
                    // The online check runs only after a valid local license, and with
                    // blockOnFailure false, so its missing-settings, bad-URL and network failures
                    // return quietly instead of exiting; a server denial can still exit through
                    // HandleOnlineResult.
                    CheckOnlineStatus(productId, false);
                    return;
                }

                // The receipt dialog is chosen only when the settings file sets ActivationMode to
                // EtsyReceipt (any case); every other mode falls through to the code-paste dialog.
                if (onlineSettings != null && onlineSettings.UseEtsyReceiptActivation)
                {
                    using (var form = new EtsyActivationForm(productId, onlineSettings, result.Message))
                    {
                        if (form.ShowDialog() == DialogResult.OK)
                        {
                            // RestartCurrentProcess starts a new copy and calls
                            // Environment.Exit(0), so the Exit(100) below is reached only when the
                            // dialog was cancelled or closed.
                            RestartCurrentProcess();
                        }
                    }
                    Environment.Exit(100);
                    return;
                }
                using (var form = new ActivationForm(productId, result.Message))
                {
                    if (form.ShowDialog() == DialogResult.OK)
                    {
                        RestartCurrentProcess();
                    }
                }
                // The caller never gets control back while unlicensed: a successful activation
                // restarts, anything else exits here.
                Environment.Exit(100);
            }
            catch (Exception ex)
            {
                // Shows the exception text so the user can report it; the process then exits with
                // 101 instead of continuing unlicensed.
                MessageBox.Show("The license check failed:\r\n\r\n" + ex.Message, "Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Environment.Exit(101);
            }
        }

        /// <summary>
        /// Public site code shown to the user and sent in online checks; it is the current form,
        /// without the user domain name.
        /// </summary>
        public static string GetMachineCode()
        {
            return GetMachineCode(false);
        }

        /// <summary>
        /// Older machine code that also mixed in the user domain name; ValidateLicenseXml accepts
        /// it as well so licenses issued against it keep working.
        /// </summary>
        private static string GetLegacyMachineCode()
        {
            return GetMachineCode(true);
        }

        /// <summary>
        /// Builds the identity from the system UUID, BIOS serial, CPU id and computer name, in that
        /// order, joined with '|'. Blank WMI results are dropped, so a missing BIOS serial gives
        /// "UUID|CPUID|NAME" and a different hash than a machine where it is present. The joined
        /// text is upper-cased, SHA-256 hashed, and the first 32 hex characters (16 of the 32
        /// bytes) are returned, so the result is always 32 uppercase hex digits.
        /// </summary>
        private static string GetMachineCode(bool includeUserDomain)
        {
            var parts = new List<string>
            {
                QueryWmi("Win32_ComputerSystemProduct", "UUID"),
                QueryWmi("Win32_BIOS", "SerialNumber"),
                QueryWmi("Win32_Processor", "ProcessorId"),
                Environment.MachineName
            };
            if (includeUserDomain)
            {
                parts.Add(Environment.UserDomainName);
            }

            // Filtering blanks keeps '|' separators from piling up when WMI is unavailable; it
            // also means a value that later appears or vanishes changes the code.
            var raw = string.Join("|", parts.Where(s => !string.IsNullOrWhiteSpace(s)).ToArray());
            // Only the computer name remains if every part was blank; since it is also one of the
            // parts this branch is a guard for an empty join.
            if (string.IsNullOrWhiteSpace(raw))
            {
                raw = Environment.MachineName;
            }

            using (var sha = SHA256.Create())
            {
                // Upper-casing before hashing makes the code independent of the case WMI or the OS
                // reports values in.
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(raw.ToUpperInvariant()));
                return ToHex(hash).Substring(0, 32);
            }
        }

        /// <summary>
        /// Looks for a license file first; only when none exists is the receipt activation record
        /// tried. A receipt failure of any kind, including a different computer, is reported as the
        /// generic "No activation was found."
        /// </summary>
        private static ValidationResult Validate(string productId)
        {
            // FindLicensePath returns the first existing candidate, so a present but invalid file
            // in an earlier location hides a valid one later in the list.
            var path = FindLicensePath(productId);
            if (path == null)
            {
                var etsy = ValidateEtsyActivation(productId);
                if (!etsy.Valid)
                {
                    return ValidationResult.Fail("No activation was found.");
                }
                return etsy;
            }

            string xml;
            try
            {
                xml = File.ReadAllText(path, Encoding.UTF8);
            }
            catch (Exception ex)
            {
                return ValidationResult.Fail("The saved activation could not be read: " + ex.Message);
            }

            // The file's text goes through the same checks as a freshly pasted activation code in
            // TryActivate.
            return ValidateLicenseXml(productId, xml);
        }

        /// <summary>
        /// Checks run in order: well-formed XML, product, machine, expiry, signature. The first
        /// failure returns its message, so a wrong-product license reports that even if its
        /// signature is also bad. On success the signature is recorded as a trusted activation for
        /// this machine.
        /// </summary>
        private static ValidationResult ValidateLicenseXml(string productId, string xml)
        {
            // Whitespace is not preserved and Read trims each value, so the payload is built from
            // trimmed texts and the signer must have signed trimmed values.
            var doc = new XmlDocument { PreserveWhitespace = false };
            try
            {
                doc.LoadXml(xml);
            }
            catch
            {
                return ValidationResult.Fail("The activation code is not valid.");
            }

            // Read looks under /SolveroLicense first and then /SolveroEtsyActivation; a missing
            // element gives "", which still takes part in the signed payload.
            var licenseProduct = Read(doc, "ProductId");
            var customer = Read(doc, "CustomerName");
            var serial = Read(doc, "SerialNumber");
            var machineId = Read(doc, "MachineId");
            var type = Read(doc, "LicenseType");
            var expires = Read(doc, "ExpiresOnUtc");
            var features = Read(doc, "Features");
            var issued = Read(doc, "IssuedOnUtc");
            var signature = Read(doc, "Signature");

            // "*" as the product id is a wildcard accepted for any product; any other value must
            // equal the requested id ignoring case.
            if (!string.Equals(licenseProduct, productId, StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(licenseProduct, "*", StringComparison.Ordinal))
            {
                return ValidationResult.Fail("This activation is for a different product.");
            }

            // A license matches the current code, the legacy code (with user domain) or the "*"
            // wildcard; comparisons ignore case.
            var currentMachine = GetMachineCode();
            var legacyMachine = GetLegacyMachineCode();
            if (!string.Equals(machineId, currentMachine, StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(machineId, legacyMachine, StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(machineId, "*", StringComparison.Ordinal))
            {
                // On a machine mismatch the license can still pass if a DPAPI-protected trusted
                // record for the same product and signature hash exists on this computer and
                // decrypts here; the signature is still verified further down.
                var signatureHash1 = HashText(signature);
                if (!HasTrustedActivation(licenseProduct, signatureHash1))
                {
                    return ValidationResult.Fail("This activation is for a different computer.");
                }
            }

            // An empty ExpiresOnUtc means no expiry; the raw string, not the parsed date, is what
            // enters the signed payload below.
            if (!string.IsNullOrWhiteSpace(expires))
            {
                DateTime expiresOn;
                // A null provider parses with the current culture, and AdjustToUniversal converts
                // a value with an offset or zone to UTC; a text with no zone is left as is and
                // treated as UTC by the comparison.
                if (!DateTime.TryParse(expires, null, DateTimeStyles.AdjustToUniversal, out expiresOn))
                {
                    return ValidationResult.Fail("The activation expiration date is not valid.");
                }
                // Example: ExpiresOnUtc "2030-01-01T00:00:00Z" passes until that instant in UTC;
                // after it, the message shows the date in local short format.
                if (DateTime.UtcNow > expiresOn.ToUniversalTime())
                {
                    return ValidationResult.Fail("This activation expired on " + expiresOn.ToLocalTime().ToShortDateString() + ".");
                }
            }

            // The eight fields are joined in the fixed BuildPayload order; changing that order or
            // any field text makes every existing signature fail.
            var payload = BuildPayload(licenseProduct, customer, serial, machineId, type, expires, features, issued);
            if (!Verify(payload, signature))
            {
                return ValidationResult.Fail("The activation signature is not valid.");
            }

            // Writes (or rewrites) the trusted record for this product and signature on every
            // successful validation, refreshing its timestamp.
            RememberTrustedActivation(licenseProduct, signature);
            return ValidationResult.Ok();
        }

        /// <summary>
        /// Candidate order: machine-wide app data, per-user app data, the program folder with the
        /// product name, then the program folder's generic license name. SaveActivatedLicense
        /// writes to the first two, so a saved activation is found on the next start.
        /// </summary>
        private static string FindLicensePath(string productId)
        {
            var baseDir = AppDomain.CurrentDomain.BaseDirectory;
            var candidates = new[]
            {
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SOLVERO Licensing", productId + ".license.xml"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SOLVERO Licensing", productId + ".license.xml"),
                Path.Combine(baseDir, productId + ".license.xml"),
                Path.Combine(baseDir, "solvero-license.xml")
            };

            // File.Exists is used as the predicate; an unreadable existing file is still chosen
            // and then fails in Validate.
            return candidates.FirstOrDefault(File.Exists);
        }

        /// <summary>
        /// Same file that CheckOnlineStatus reads; here every load error is swallowed and reported
        /// as null so Check can fall back to the default dialog.
        /// </summary>
        private static OnlineSettings LoadOnlineSettingsOrNull()
        {
            var baseDir = AppDomain.CurrentDomain.BaseDirectory;
            var path = Path.Combine(baseDir, "solvero-online.xml");
            if (!File.Exists(path))
            {
                return null;
            }
            try
            {
                return OnlineSettings.Load(path);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Online check in steps: settings file, load, API URL, product and version defaults,
        /// account code, HTTP GET, JSON parse, result handling. When blockOnFailure is true each
        /// failure exits with its own code (104 to 108); when false each returns silently, except
        /// that unreadable settings always show a warning.
        /// </summary>
        private static void CheckOnlineStatus(string productId, bool blockOnFailure)
        {
            var baseDir = AppDomain.CurrentDomain.BaseDirectory;
            var settingsPath = Path.Combine(baseDir, "solvero-online.xml");
            if (!File.Exists(settingsPath))
            {
                if (blockOnFailure)
                {
                    MessageBox.Show("Online license settings were not found.", "Online License", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Environment.Exit(104);
                }
                return;
            }

            OnlineSettings settings;
            try
            {
                settings = OnlineSettings.Load(settingsPath);
            }
            catch (Exception ex)
            {
                // This warning is shown whether or not blockOnFailure is set; only the exit
                // depends on it.
                MessageBox.Show("Online check settings could not be read:\r\n\r\n" + ex.Message, "Online Check", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                if (blockOnFailure)
                {
                    Environment.Exit(105);
                }
                return;
            }

            if (string.IsNullOrWhiteSpace(settings.ApiUrl))
            {
                if (blockOnFailure)
                {
                    MessageBox.Show("Online license server URL is missing.", "Online License", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Environment.Exit(106);
                }
                return;
            }

            // ProductId and InstalledVersion in the settings override the caller's product id and
            // the entry assembly version when present.
            var checkProductId = string.IsNullOrWhiteSpace(settings.ProductId) ? productId : settings.ProductId;
            var installedVersion = string.IsNullOrWhiteSpace(settings.InstalledVersion) ? GetEntryAssemblyVersion() : settings.InstalledVersion;
            // May show the account-code dialog, restart the process or exit with 103; an empty
            // result means the check is skipped.
            var accountCode = ResolveOnlineAccountCode(checkProductId, settings);
            if (string.IsNullOrWhiteSpace(accountCode))
            {
                if (blockOnFailure)
                {
                    Environment.Exit(107);
                }
                return;
            }

            try
            {
                // OR-ing adds TLS 1.2 to whatever protocols are already enabled instead of
                // replacing them.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
                using (var client = new WebClient())
                {
                    client.Headers["User-Agent"] = "SOLVERO-LicenseRuntime/0.5";
                    if (!string.IsNullOrWhiteSpace(settings.ApiKey))
                    {
                        // The API key header is sent only when the settings supply one.
                        client.Headers["X-SOLVERO-API-Key"] = settings.ApiKey;
                    }

                    // The current machine code (not the legacy one) identifies this computer to
                    // the server.
                    var url = BuildCheckUrl(settings.ApiUrl, accountCode, checkProductId, installedVersion, GetMachineCode(), settings.AppName);
                    var json = client.DownloadString(url);
                    var result = OnlineCheckResult.Parse(json);
                    // Parse errors and HTTP errors throw into the catch below, so a bad reply is
                    // treated like a network failure.
                    HandleOnlineResult(result, installedVersion, settings);
                }
            }
            catch (Exception ex)
            {
                // The error box appears only when ShowErrors is on and blocking is requested; with
                // blockOnFailure false, as Check passes, failures are silent.
                if (settings.ShowErrors && blockOnFailure)
                {
                    MessageBox.Show("The online status check failed:\r\n\r\n" + ex.Message, "Online Check", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                if (blockOnFailure)
                {
                    Environment.Exit(108);
                }
            }
        }

        /// <summary>
        /// Precedence: account code in the settings file, then a saved account file, then "" when
        /// RequireAccountCode is off, and only then the dialog. When the dialog is confirmed the
        /// code is saved and the process restarts, so the next start finds it in the saved file;
        /// cancelling exits with 103.
        /// </summary>
        private static string ResolveOnlineAccountCode(string productId, OnlineSettings settings)
        {
            if (!string.IsNullOrWhiteSpace(settings.AccountCode))
            {
                return settings.AccountCode.Trim();
            }
            var saved = LoadSavedAccountCode(productId);
            if (!string.IsNullOrWhiteSpace(saved))
            {
                return saved;
            }
            if (!settings.RequireAccountCode)
            {
                return "";
            }
            using (var form = new AccountCodeForm(productId, settings))
            {
                if (form.ShowDialog() == DialogResult.OK)
                {
                    SaveAccountCode(productId, form.AccountCode);
                    MessageBox.Show("The account code was saved. The program will reopen now.", "Account Connected", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    RestartCurrentProcess();
                    // Not reached in practice, since RestartCurrentProcess exits; the return only
                    // satisfies the compiler.
                    return "";
                }
            }
            Environment.Exit(103);
            return "";
        }

        /// <summary>
        /// Example: product "App1" gives &lt;app data folder&gt;\SOLVERO
        /// Licensing\App1.account.xml.
        /// </summary>
        private static string GetAccountCodePath(string productId, Environment.SpecialFolder folder)
        {
            return Path.Combine(Environment.GetFolderPath(folder), "SOLVERO Licensing", productId + ".account.xml");
        }

        /// <summary>
        /// Machine-wide file first, then per-user; the first file whose product matches (ignoring
        /// case) or is blank and whose code is non-blank wins. Unreadable or malformed files are
        /// skipped, and "" means none was found.
        /// </summary>
        private static string LoadSavedAccountCode(string productId)
        {
            var paths = new[]
            {
                GetAccountCodePath(productId, Environment.SpecialFolder.CommonApplicationData),
                GetAccountCodePath(productId, Environment.SpecialFolder.LocalApplicationData)
            };
            foreach (var path in paths)
            {
                if (!File.Exists(path))
                {
                    continue;
                }
                try
                {
                    var doc = new XmlDocument { PreserveWhitespace = false };
                    doc.Load(path);
                    var savedProduct = ReadPath(doc, "/SolveroAccount/ProductId");
                    var code = ReadPath(doc, "/SolveroAccount/AccountCode");
                    // A blank saved ProductId acts as a match for any product.
                    if ((string.Equals(savedProduct, productId, StringComparison.OrdinalIgnoreCase) || string.IsNullOrWhiteSpace(savedProduct)) && !string.IsNullOrWhiteSpace(code))
                    {
                        return code.Trim();
                    }
                }
                catch
                {
                }
            }
            return "";
        }

        /// <summary>
        /// Writes a small XML record to the machine-wide folder, falling back to the per-user
        /// folder on any error; an error in the fallback write propagates to the caller.
        /// </summary>
        private static void SaveAccountCode(string productId, string accountCode)
        {
            var path = GetAccountCodePath(productId, Environment.SpecialFolder.CommonApplicationData);
            // EscapeXml escapes the inserted values so characters like '<' or '&' in a code do not
            // break the document.
            var xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n" +
                      "<SolveroAccount>\r\n" +
                      "  <ProductId>" + EscapeXml(productId) + "</ProductId>\r\n" +
                      "  <AccountCode>" + EscapeXml((accountCode ?? "").Trim()) + "</AccountCode>\r\n" +
                      "  <SavedOnUtc>" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") + "</SavedOnUtc>\r\n" +
                      "</SolveroAccount>\r\n";
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, xml, Encoding.UTF8);
            }
            catch
            {
                var fallback = GetAccountCodePath(productId, Environment.SpecialFolder.LocalApplicationData);
                Directory.CreateDirectory(Path.GetDirectoryName(fallback));
                File.WriteAllText(fallback, xml, Encoding.UTF8);
            }
        }

        /// <summary>
        /// Appends the five query parameters, each escaped with Uri.EscapeDataString; null values
        /// become empty parameters. A URL already holding '?' gets '&amp;' so an existing query
        /// string is extended, not replaced.
        /// </summary>
        private static string BuildCheckUrl(string apiUrl, string accountCode, string productId, string installedVersion, string machineCode, string appName)
        {
            var separator = apiUrl.Contains("?") ? "&" : "?";
            return apiUrl + separator +
                   "account_code=" + Uri.EscapeDataString(accountCode ?? "") +
                   "&product_id=" + Uri.EscapeDataString(productId ?? "") +
                   "&installed_version=" + Uri.EscapeDataString(installedVersion ?? "") +
                   "&machine_code=" + Uri.EscapeDataString(machineCode ?? "") +
                   "&app_name=" + Uri.EscapeDataString(appName ?? "");
        }

        private static string GetEntryAssemblyVersion()
        {
            try
            {
                var asm = System.Reflection.Assembly.GetEntryAssembly();
                if (asm != null)
                {
                    return asm.GetName().Version.ToString();
                }
            }
            catch
            {
            }
            return "";
        }

        /// <summary>
        /// Starts a new copy of the executable with the same arguments (the first command-line
        /// element is the program path and is skipped) and then exits the current process with 0;
        /// it never returns.
        /// </summary>
        private static void RestartCurrentProcess()
        {
            var args = Environment.GetCommandLineArgs()
                .Skip(1)
                .Select(QuoteArgument)
                .ToArray();
            var info = new ProcessStartInfo
            {
                FileName = Application.ExecutablePath,
                Arguments = string.Join(" ", args),
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                UseShellExecute = true
            };
            Process.Start(info);
            Environment.Exit(0);
        }

        /// <summary>
        /// Quotes one argument so the Windows command-line parser gives it back unchanged: empty
        /// becomes "", and values without space, tab or quote pass through untouched.
        /// </summary>
        private static string QuoteArgument(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return "\"\"";
            }
            if (value.IndexOfAny(new[] { ' ', '\t', '"' }) < 0)
            {
                return value;
            }
            // Backslashes are literal unless a quote follows: double those before a quote, which is
            // then escaped, and those before the closing quote.
            var escaped = Regex.Replace(value, @"(\\*)""", @"$1$1\""");
            // Example: say "hi" becomes "say \"hi\"", and C:\my dir\ becomes "C:\my dir\\" so the
            // trailing backslash does not escape the closing quote.
            return "\"" + Regex.Replace(escaped, @"(\\+)\z", "$1$1") + "\"";
        }

        /// <summary>
        /// A denied result shows the server message when ShowErrors is set and exits with 102 only
        /// when BlockWhenOnlineDenied is set. Disabled content is only reported, and an update is
        /// offered only when the server sets both update_available and update_url.
        /// </summary>
        private static void HandleOnlineResult(OnlineCheckResult result, string installedVersion, OnlineSettings settings)
        {
            if (!result.Ok)
            {
                if (settings.ShowErrors)
                {
                    MessageBox.Show(result.Message, "Online Status", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                if (settings.BlockWhenOnlineDenied)
                {
                    Environment.Exit(102);
                }
                return;
            }

            if (!result.ContentEnabled && settings.ShowContentDisabled)
            {
                MessageBox.Show("Online content is currently disabled for this account.", "Content Disabled", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            if (!result.UpdateAvailable || string.IsNullOrWhiteSpace(result.UpdateUrl))
            {
                return;
            }

            var message = "A newer version is available.\r\n\r\n" +
                          "Installed version: " + installedVersion + "\r\n" +
                          "Latest version: " + result.LatestVersion + "\r\n\r\n" +
                          "Open the update download now?";
            if (MessageBox.Show(message, "Update Available", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
            {
                DownloadVerifyAndOfferRun(result, settings);
            }
        }

        /// <summary>
        /// Without a SHA-256 from the server the installer is never downloaded here; the URL is
        /// opened through the shell instead. With a hash, the file is downloaded into a per-app
        /// folder under the temp directory, hashed, deleted on mismatch, and run only after the
        /// user agrees, after which the program exits.
        /// </summary>
        private static void DownloadVerifyAndOfferRun(OnlineCheckResult result, OnlineSettings settings)
        {
            if (string.IsNullOrWhiteSpace(result.UpdateSha256))
            {
                MessageBox.Show("This update does not have a verification hash. The download page will open instead.", "Update Verification", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Process.Start(result.UpdateUrl);
                return;
            }

            var fileName = GetDownloadFileName(result.UpdateUrl);
            // The app name, or a default, is sanitised so it can serve as a folder name.
            var folder = SanitizeFileName(string.IsNullOrWhiteSpace(settings.AppName) ? "SOLVERO Update" : settings.AppName);
            var targetFolder = Path.Combine(Path.GetTempPath(), "SOLVERO Updates", folder);
            Directory.CreateDirectory(targetFolder);
            var targetPath = Path.Combine(targetFolder, fileName);

            try
            {
                // Any earlier file of the same name is removed first, so a failed download cannot
                // leave an old file to be verified.
                if (File.Exists(targetPath))
                {
                    File.Delete(targetPath);
                }

                // The progress form is shown modeless and painted once with Refresh, because
                // DownloadFile blocks this thread and no messages are pumped until it returns.
                using (var progress = new DownloadProgressForm(fileName))
                {
                    progress.Show();
                    progress.Refresh();
                    using (var client = new WebClient())
                    {
                        client.Headers["User-Agent"] = "SOLVERO-LicenseRuntime/0.3";
                        client.DownloadFile(result.UpdateUrl, targetPath);
                    }
                    progress.Close();
                }

                var actual = ComputeSha256(targetPath);
                // ComputeSha256 returns lowercase hex; comparing ignoring case accepts a server
                // hash in either case.
                if (!string.Equals(actual, result.UpdateSha256, StringComparison.OrdinalIgnoreCase))
                {
                    File.Delete(targetPath);
                    MessageBox.Show("The update was downloaded, but verification failed.\r\n\r\nExpected:\r\n" + result.UpdateSha256 + "\r\n\r\nActual:\r\n" + actual + "\r\n\r\nThe update will not be run.", "Update Verification Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                var runMessage = "The update was downloaded and verified.\r\n\r\nFile:\r\n" + targetPath + "\r\n\r\nThe program needs to close before installing the update.\r\n\r\nClose this program and run the installer now?";
                if (MessageBox.Show(runMessage, "Close and Install", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    // Shell execution lets the OS run the installer as it would when opened by the
                    // user; the exit that follows frees the program's files for the installer.
                    Process.Start(new ProcessStartInfo
                    {
                        FileName = targetPath,
                        UseShellExecute = true
                    });
                    Environment.Exit(0);
                }
            }
            catch (Exception ex)
            {
                // Download, hashing and launch errors are reported here and the program keeps
                // running on its current version.
                MessageBox.Show("The update could not be downloaded or verified:\r\n\r\n" + ex.Message, "Update Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Takes the last path segment of the URL, ignoring any query string: a path ending in
        /// /setup.exe with ?token=x gives "setup.exe". A relative or malformed URL, or a path
        /// ending in '/', falls back to the default installer name.
        /// </summary>
        private static string GetDownloadFileName(string url)
        {
            try
            {
                var uri = new Uri(url);
                var name = Path.GetFileName(uri.LocalPath);
                if (!string.IsNullOrWhiteSpace(name))
                {
                    return SanitizeFileName(name);
                }
            }
            catch
            {
            }
            return "SOLVERO_Update.exe";
        }

        /// <summary>
        /// Replaces each invalid file-name character with '_'; a blank result becomes the default
        /// installer name.
        /// </summary>
        private static string SanitizeFileName(string name)
        {
            foreach (char c in Path.GetInvalidFileNameChars())
            {
                name = name.Replace(c, '_');
            }
            return string.IsNullOrWhiteSpace(name) ? "SOLVERO_Update.exe" : name;
        }

        /// <summary>
        /// Streams the file through SHA-256 so large installers are not loaded into memory; returns
        /// 64 lowercase hex characters.
        /// </summary>
        private static string ComputeSha256(string path)
        {
            using (var stream = File.OpenRead(path))
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(stream);
                return ToHex(hash).ToLowerInvariant();
            }
        }

        /// <summary>
        /// Removes all whitespace first, so a code wrapped over several lines still decodes; an
        /// optional prefix is removed ignoring case. Invalid base64 throws FormatException, which
        /// TryActivate turns into a user message.
        /// </summary>
        private static string DecodeActivationCode(string activationCode)
        {
            var cleaned = new string((activationCode ?? "").Where(c => !char.IsWhiteSpace(c)).ToArray());
            if (cleaned.StartsWith("SOLVERO-", StringComparison.OrdinalIgnoreCase))
            {
                cleaned = cleaned.Substring("SOLVERO-".Length);
            }
            var bytes = Convert.FromBase64String(cleaned);
            return Encoding.UTF8.GetString(bytes);
        }

        /// <summary>
        /// Writes to the first FindLicensePath candidate, falling back to the second on any error;
        /// an error in the fallback write propagates to TryActivate.
        /// </summary>
        private static void SaveActivatedLicense(string productId, string xml)
        {
            var path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SOLVERO Licensing", productId + ".license.xml");
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, xml, Encoding.UTF8);
            }
            catch
            {
                var fallback = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SOLVERO Licensing", productId + ".license.xml");
                Directory.CreateDirectory(Path.GetDirectoryName(fallback));
                File.WriteAllText(fallback, xml, Encoding.UTF8);
            }
        }

        /// <summary>
        /// Example: product "App1" gives &lt;app data folder&gt;\SOLVERO
        /// Licensing\App1.trusted.xml.
        /// </summary>
        private static string GetTrustedActivationPath(string productId, Environment.SpecialFolder folder)
        {
            return Path.Combine(Environment.GetFolderPath(folder), "SOLVERO Licensing", productId + ".trusted.xml");
        }

        /// <summary>
        /// Stores the product id and the signature's SHA-256 hash in plain XML, plus a DPAPI blob
        /// of "product\nhash\ntimestamp". LocalMachine scope means the blob decrypts only on this
        /// computer, and the product-specific entropy means a record for another product does not
        /// decrypt. Blank inputs write nothing, and write failures in both folders are swallowed.
        /// </summary>
        private static void RememberTrustedActivation(string productId, string signature)
        {
            if (string.IsNullOrWhiteSpace(productId) || string.IsNullOrWhiteSpace(signature))
            {
                return;
            }
            var signatureHash = HashText(signature);
            var payload = productId + "\n" + signatureHash + "\n" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
            var protectedBytes = ProtectedData.Protect(
                Encoding.UTF8.GetBytes(payload),
                TrustedActivationEntropy(productId),
                DataProtectionScope.LocalMachine);
            var protectedText = Convert.ToBase64String(protectedBytes);
            var xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n" +
                      "<SolveroTrustedActivation>\r\n" +
                      "  <ProductId>" + EscapeXml(productId) + "</ProductId>\r\n" +
                      "  <SignatureHash>" + EscapeXml(signatureHash) + "</SignatureHash>\r\n" +
                      "  <ProtectedBlob>" + EscapeXml(protectedText) + "</ProtectedBlob>\r\n" +
                      "</SolveroTrustedActivation>\r\n";
            var path = GetTrustedActivationPath(productId, Environment.SpecialFolder.CommonApplicationData);
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, xml, Encoding.UTF8);
            }
            catch
            {
                try
                {
                    var fallback = GetTrustedActivationPath(productId, Environment.SpecialFolder.LocalApplicationData);
                    Directory.CreateDirectory(Path.GetDirectoryName(fallback));
                    File.WriteAllText(fallback, xml, Encoding.UTF8);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Tries the machine-wide record, then the per-user one. A record counts only when its
        /// plain product and hash match, its blob decrypts on this machine with this product's
        /// entropy, and the decrypted first two lines repeat the same product and hash. Any parse
        /// or decrypt error skips to the next file, and false means no record qualified.
        /// </summary>
        private static bool HasTrustedActivation(string productId, string signatureHash)
        {
            if (string.IsNullOrWhiteSpace(productId) || string.IsNullOrWhiteSpace(signatureHash))
            {
                return false;
            }
            var paths = new[]
            {
                GetTrustedActivationPath(productId, Environment.SpecialFolder.CommonApplicationData),
                GetTrustedActivationPath(productId, Environment.SpecialFolder.LocalApplicationData)
            };
            foreach (var path in paths)
            {
                if (!File.Exists(path))
                {
                    continue;
                }
                try
                {
                    var doc = new XmlDocument { PreserveWhitespace = false };
                    doc.Load(path);
                    var savedProduct = ReadPath(doc, "/SolveroTrustedActivation/ProductId");
                    var savedHash = ReadPath(doc, "/SolveroTrustedActivation/SignatureHash");
                    var blob = ReadPath(doc, "/SolveroTrustedActivation/ProtectedBlob");
                    if (!string.Equals(savedProduct, productId, StringComparison.OrdinalIgnoreCase) ||
                        !string.Equals(savedHash, signatureHash, StringComparison.OrdinalIgnoreCase) ||
                        string.IsNullOrWhiteSpace(blob))
                    {
                        continue;
                    }

                    var protectedBytes = Convert.FromBase64String(blob);
                    var decoded = ProtectedData.Unprotect(
                        protectedBytes,
                        TrustedActivationEntropy(productId),
                        DataProtectionScope.LocalMachine);
                    var payloadParts = Encoding.UTF8.GetString(decoded).Split('\n');
                    // The timestamp in the third line is not checked; only the product and hash
                    // lines must match.
                    if (payloadParts.Length >= 2 &&
                        string.Equals(payloadParts[0], productId, StringComparison.OrdinalIgnoreCase) &&
                        string.Equals(payloadParts[1], signatureHash, StringComparison.OrdinalIgnoreCase))
                    {
                        return true;
                    }
                }
                catch
                {
                }
            }
            return false;
        }

        /// <summary>
        /// Entropy binds each protected blob to its product id; the same id must be passed to
        /// Protect and Unprotect.
        /// </summary>
        private static byte[] TrustedActivationEntropy(string productId)
        {
            return Encoding.UTF8.GetBytes("SOLVERO Trusted Activation|" + productId);
        }

        /// <summary>
        /// Uppercase hex SHA-256 of the UTF-8 text; null hashes like the empty string. Callers
        /// compare these hashes ignoring case.
        /// </summary>
        private static string HashText(string value)
        {
            using (var sha = SHA256.Create())
            {
                return ToHex(sha.ComputeHash(Encoding.UTF8.GetBytes(value ?? "")));
            }
        }

        /// <summary>
        /// Decodes the pasted code to XML, runs it through ValidateLicenseXml and saves it only
        /// when valid, so a bad code never replaces a saved license. The message is the user-facing
        /// result for the dialog in every case.
        /// </summary>
        private static bool TryActivate(string productId, string activationCode, out string message)
        {
            string xml;
            try
            {
                xml = DecodeActivationCode(activationCode);
            }
            catch
            {
                message = "The activation code could not be read. Please paste the full code exactly as it was sent.";
                return false;
            }

            // A successful check here also writes the trusted-activation record as a side effect.
            var result = ValidateLicenseXml(productId, xml);
            if (!result.Valid)
            {
                message = result.Message;
                return false;
            }

            try
            {
                SaveActivatedLicense(productId, xml);
            }
            catch (Exception ex)
            {
                message = "The activation was valid, but it could not be saved: " + ex.Message;
                return false;
            }

            message = "Activation complete.";
            return true;
        }

        /// <summary>
        /// The single fixed location of the receipt activation record; it is always the
        /// machine-wide folder, with no per-user fallback.
        /// </summary>
        private static string GetEtsyLicensePath(string productId)
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SOLVERO Licensing", productId + ".etsy-license.xml");
        }

        /// <summary>
        /// Accepts the record only when its product equals the requested one and its MachineId
        /// equals the current machine code exactly (no legacy code, no wildcard). It also rebuilds
        /// the payload from the plain XML fields and compares it with the DPAPI-decrypted blob, so
        /// an edited field or a file copied from another computer fails. Any exception, such as an
        /// empty blob that cannot be decrypted, is returned as a failure.
        /// </summary>
        private static ValidationResult ValidateEtsyActivation(string productId)
        {
            var path = GetEtsyLicensePath(productId);
            if (!File.Exists(path))
            {
                return ValidationResult.Fail("No Etsy receipt activation was found.");
            }

            try
            {
                var doc = new XmlDocument { PreserveWhitespace = false };
                doc.Load(path);
                var licenseProduct = Read(doc, "ProductId");
                var machineId = Read(doc, "MachineId");
                var orderNumber = Read(doc, "OrderNumber");
                var activatedOn = Read(doc, "ActivatedOnUtc");
                var serverUrl = Read(doc, "ServerUrl");
                var protectedBlob = Read(doc, "ProtectedBlob");

                if (!string.Equals(licenseProduct, productId, StringComparison.OrdinalIgnoreCase))
                {
                    return ValidationResult.Fail("This Etsy activation is for a different product.");
                }

                var currentMachine = GetMachineCode();
                if (!string.Equals(machineId, currentMachine, StringComparison.OrdinalIgnoreCase))
                {
                    return ValidationResult.Fail("This Etsy activation is for a different computer.");
                }

                var expectedPayload = BuildEtsyPayload(licenseProduct, machineId, orderNumber, activatedOn, serverUrl);
                var decodedPayload = UnprotectEtsyPayload(productId, protectedBlob);
                // Ordinal comparison: every field, including the ActivatedOnUtc text and server
                // URL, must match byte for byte what was protected when the record was saved.
                if (!string.Equals(expectedPayload, decodedPayload, StringComparison.Ordinal))
                {
                    return ValidationResult.Fail("The Etsy activation could not be verified on this computer.");
                }

                return ValidationResult.Ok();
            }
            catch (Exception ex)
            {
                return ValidationResult.Fail("The Etsy activation could not be read: " + ex.Message);
            }
        }

        /// <summary>
        /// Flow: check the receipt number, resolve the order API URL, ask the server to activate
        /// this machine for the order, then save a local DPAPI-protected record. Any exception,
        /// including one while saving, becomes a failure message, so the dialog stays open for
        /// another try.
        /// </summary>
        private static bool TryActivateWithEtsyReceipt(string productId, OnlineSettings settings, string orderNumber, out string message)
        {
            orderNumber = (orderNumber ?? "").Trim();
            if (orderNumber.Length == 0)
            {
                message = "Enter the Etsy receipt number from the purchase.";
                return false;
            }
            // char.IsDigit accepts any Unicode decimal digit, not only 0 to 9; empty input was
            // already rejected above.
            if (!orderNumber.All(char.IsDigit))
            {
                message = "The Etsy receipt number should contain numbers only.";
                return false;
            }

            // An explicit EtsyOrderApiUrl wins; otherwise it is derived from ApiUrl when that ends
            // in /check.php.
            var apiUrl = settings.EtsyOrderApiUrl;
            if (string.IsNullOrWhiteSpace(apiUrl))
            {
                apiUrl = DeriveEtsyOrderApiUrl(settings.ApiUrl);
            }
            if (string.IsNullOrWhiteSpace(apiUrl))
            {
                message = "This program is missing the Etsy activation server address.";
                return false;
            }

            var checkProductId = string.IsNullOrWhiteSpace(settings.ProductId) ? productId : settings.ProductId;
            var machineCode = GetMachineCode();
            try
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
                using (var client = new WebClient())
                {
                    client.Headers["User-Agent"] = "SOLVERO-LicenseRuntime/0.5";
                    if (!string.IsNullOrWhiteSpace(settings.ApiKey))
                    {
                        client.Headers["X-SOLVERO-API-Key"] = settings.ApiKey;
                    }

                    // activate=1 asks the server to bind the order to this machine code rather
                    // than only look it up.
                    var url = BuildEtsyOrderUrl(apiUrl, orderNumber, checkProductId, machineCode, true);
                    var json = client.DownloadString(url);
                    var result = EtsyOrderResult.Parse(json);
                    if (!result.Ok)
                    {
                        message = string.IsNullOrWhiteSpace(result.Message) ? "The Etsy receipt could not be activated." : result.Message;
                        return false;
                    }
                }

                // The record is saved under the caller's productId, not the settings override,
                // because ValidateEtsyActivation looks it up by the caller's id.
                SaveEtsyActivation(productId, machineCode, orderNumber, apiUrl);
                message = "Activation complete.";
                return true;
            }
            catch (Exception ex)
            {
                message = "The Etsy activation check failed: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Example: a URL ending in /api/check.php becomes the same URL ending in
        /// /api/etsy_order.php. Anything else, including a URL with a query string after check.php,
        /// gives "", which the caller treats as missing.
        /// </summary>
        private static string DeriveEtsyOrderApiUrl(string apiUrl)
        {
            if (string.IsNullOrWhiteSpace(apiUrl))
            {
                return "";
            }
            if (apiUrl.EndsWith("/check.php", StringComparison.OrdinalIgnoreCase))
            {
                return apiUrl.Substring(0, apiUrl.Length - "/check.php".Length) + "/etsy_order.php";
            }
            return "";
        }

        /// <summary>
        /// Same separator rule as BuildCheckUrl: '&amp;' when the URL already has a query string,
        /// otherwise '?'.
        /// </summary>
        private static string BuildEtsyOrderUrl(string apiUrl, string orderNumber, string productId, string machineCode, bool activate)
        {
            var separator = apiUrl.Contains("?") ? "&" : "?";
            return apiUrl + separator +
                   "order_number=" + Uri.EscapeDataString(orderNumber ?? "") +
                   "&product_id=" + Uri.EscapeDataString(productId ?? "") +
                   "&machine_code=" + Uri.EscapeDataString(machineCode ?? "") +
                   "&activate=" + (activate ? "1" : "0");
        }

        private static void SaveEtsyActivation(string productId, string machineCode, string orderNumber, string serverUrl)
        {
            // The timestamp string is created once and used both in the protected payload and in
            // the ActivatedOnUtc element, so validation can rebuild an identical payload.
            var activatedOn = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
            var payload = BuildEtsyPayload(productId, machineCode, orderNumber, activatedOn, serverUrl);
            var protectedBlob = ProtectEtsyPayload(productId, payload);
            var path = GetEtsyLicensePath(productId);
            Directory.CreateDirectory(Path.GetDirectoryName(path));

            // XmlWriter escapes element text, so any URL or order characters are stored safely;
            // write errors propagate to TryActivateWithEtsyReceipt.
            var settings = new XmlWriterSettings { Encoding = Encoding.UTF8, Indent = true };
            using (var writer = XmlWriter.Create(path, settings))
            {
                writer.WriteStartDocument();
                writer.WriteStartElement("SolveroEtsyActivation");
                writer.WriteElementString("ProductId", productId);
                writer.WriteElementString("MachineId", machineCode);
                writer.WriteElementString("OrderNumber", orderNumber);
                writer.WriteElementString("ActivatedOnUtc", activatedOn);
                writer.WriteElementString("ServerUrl", serverUrl);
                writer.WriteElementString("ProtectedBlob", protectedBlob);
                writer.WriteEndElement();
                writer.WriteEndDocument();
            }
        }

        /// <summary>
        /// Joins the five fields with '\n' in a fixed order, with nulls as "": for product App1 and
        /// order 12345 the text starts "App1\n&lt;machine code&gt;\n12345\n". Save and validate
        /// must use the same order.
        /// </summary>
        private static string BuildEtsyPayload(string productId, string machineCode, string orderNumber, string activatedOnUtc, string serverUrl)
        {
            return string.Join("\n", new[] { productId ?? "", machineCode ?? "", orderNumber ?? "", activatedOnUtc ?? "", serverUrl ?? "" });
        }

        /// <summary>
        /// DPAPI with LocalMachine scope and product-specific entropy; the base64 result is what
        /// the record stores as ProtectedBlob.
        /// </summary>
        private static string ProtectEtsyPayload(string productId, string payload)
        {
            var entropy = Encoding.UTF8.GetBytes("SOLVERO Etsy Activation|" + productId);
            var cipher = ProtectedData.Protect(Encoding.UTF8.GetBytes(payload), entropy, DataProtectionScope.LocalMachine);
            return Convert.ToBase64String(cipher);
        }

        /// <summary>
        /// Throws on invalid base64 or when the blob cannot be decrypted here (another computer,
        /// other product entropy, altered bytes); ValidateEtsyActivation catches this.
        /// </summary>
        private static string UnprotectEtsyPayload(string productId, string protectedBlob)
        {
            var entropy = Encoding.UTF8.GetBytes("SOLVERO Etsy Activation|" + productId);
            var cipher = Convert.FromBase64String(protectedBlob);
            var plain = ProtectedData.Unprotect(cipher, entropy, DataProtectionScope.LocalMachine);
            return Encoding.UTF8.GetString(plain);
        }

        /// <summary>
        /// Returns false for a blank or non-base64 signature instead of throwing. Otherwise it
        /// checks a PKCS#1 v1.5 RSA signature over the UTF-8 payload with SHA-256 against the
        /// embedded public key.
        /// </summary>
        private static bool Verify(string payload, string signatureBase64)
        {
            if (string.IsNullOrWhiteSpace(signatureBase64))
            {
                return false;
            }

            byte[] signature;
            try
            {
                signature = Convert.FromBase64String(signatureBase64);
            }
            catch
            {
                return false;
            }

            using (var rsa = new RSACryptoServiceProvider())
            {
                // Keeps the temporary key out of the persistent CSP key store.
                rsa.PersistKeyInCsp = false;
                rsa.FromXmlString(PublicKeyXml);
                return rsa.VerifyData(Encoding.UTF8.GetBytes(payload), CryptoConfig.MapNameToOID("SHA256"), signature);
            }
        }

        /// <summary>
        /// Canonical signed text: the eight license fields joined with '\n' in this order, nulls as
        /// "". Example: App1, Customer, S-1, machine "*", empty type, expiry and features, issued
        /// "2024-01-01" gives "App1\nCustomer\nS-1\n*\n\n\n\n2024-01-01". The signing side must
        /// build exactly the same string.
        /// </summary>
        internal static string BuildPayload(string productId, string customerName, string serialNumber, string machineId, string licenseType, string expiresOnUtc, string features, string issuedOnUtc)
        {
            return string.Join("\n", new[]
            {
                productId ?? "",
                customerName ?? "",
                serialNumber ?? "",
                machineId ?? "",
                licenseType ?? "",
                expiresOnUtc ?? "",
                features ?? "",
                issuedOnUtc ?? ""
            });
        }

        /// <summary>
        /// Shared by license files and receipt records: the value is read under /SolveroLicense
        /// first, then /SolveroEtsyActivation, trimmed, with "" for a missing element.
        /// </summary>
        private static string Read(XmlDocument doc, string name)
        {
            var node = doc.SelectSingleNode("/SolveroLicense/" + name);
            if (node == null)
            {
                node = doc.SelectSingleNode("/SolveroEtsyActivation/" + name);
            }
            return node == null ? "" : node.InnerText.Trim();
        }

        /// <summary>
        /// Trimmed text of the node at an absolute XPath, or "" when absent.
        /// </summary>
        private static string ReadPath(XmlDocument doc, string xpath)
        {
            var node = doc.SelectSingleNode(xpath);
            return node == null ? "" : node.InnerText.Trim();
        }

        private static string EscapeXml(string value)
        {
            // SecurityElement.Escape replaces the five XML special characters; null input becomes
            // "".
            return SecurityElement.Escape(value ?? "") ?? "";
        }

        /// <summary>
        /// Returns the first non-null value of the property across the query's instances, trimmed;
        /// any WMI error (service unavailable, access denied) gives "" so GetMachineCode just drops
        /// that part.
        /// </summary>
        private static string QueryWmi(string className, string propertyName)
        {
            try
            {
                using (var searcher = new ManagementObjectSearcher("SELECT " + propertyName + " FROM " + className))
                {
                    foreach (ManagementObject obj in searcher.Get())
                    {
                        var value = obj[propertyName];
                        if (value != null)
                        {
                            return value.ToString().Trim();
                        }
                    }
                }
            }
            catch
            {
            }
            return "";
        }

        /// <summary>
        /// Two uppercase hex digits per byte, so a 32-byte SHA-256 gives 64 characters.
        /// </summary>
        private static string ToHex(byte[] bytes)
        {
            var sb = new StringBuilder(bytes.Length * 2);
            foreach (var b in bytes)
            {
                sb.Append(b.ToString("X2"));
            }
            return sb.ToString();
        }

        /// <summary>
        /// Code-paste activation dialog: shows this machine's site code with a copy button, takes
        /// the activation code and calls TryActivate. It closes with OK only after a successful
        /// activation, which Check answers by restarting.
        /// </summary>
        private sealed class ActivationForm : Form
        {
            private readonly string _productId;
            private readonly TextBox _activationCode;
            private readonly Label _status;
            /// <summary>
            /// Shared accent and title colours; PrimaryButton reads _accent, so it must be
            /// initialised before the constructor builds buttons, which field initialisers
            /// guarantee.
            /// </summary>
            private readonly Color _accent = Color.FromArgb(0x00, 0x5C, 0xB9);
            private readonly Color _text = Color.FromArgb(0x23, 0x23, 0x23);

            public ActivationForm(string productId, string reason)
            {
                _productId = productId;
                Text = "Activate " + productId;
                StartPosition = FormStartPosition.CenterScreen;
                FormBorderStyle = FormBorderStyle.FixedDialog;
                MaximizeBox = false;
                MinimizeBox = false;
                BackColor = Color.White;
                Font = new Font("Segoe UI", 9F);
                ClientSize = new Size(620, 430);

                var title = new Label { Left = 28, Top = 24, Width = 560, Height = 34, Text = "Activate " + productId, ForeColor = _text, Font = new Font("Segoe UI Semibold", 18F) };
                Controls.Add(title);

                var intro = new Label { Left = 30, Top = 64, Width = 560, Height = 42, Text = "This copy needs an activation code before it can open. Copy the site code below and send it to SOLVERO Software.", ForeColor = Color.FromArgb(85, 85, 85) };
                Controls.Add(intro);

                var codeBox = new Panel { Left = 28, Top = 118, Width = 564, Height = 88, BackColor = Color.FromArgb(246, 248, 250) };
                Controls.Add(codeBox);
                codeBox.Controls.Add(new Label { Left = 14, Top = 12, Width = 520, Height = 20, Text = "Site code", ForeColor = Color.FromArgb(75, 75, 75), Font = new Font("Segoe UI Semibold", 9F) });
                // The site code is the current machine code, read-only so it can be copied but not
                // edited.
                var siteCode = new TextBox { Left = 14, Top = 38, Width = 370, Height = 24, ReadOnly = true, Text = GetMachineCode(), BorderStyle = BorderStyle.FixedSingle, Font = new Font("Consolas", 10F) };
                codeBox.Controls.Add(siteCode);
                var copy = PrimaryButton("Copy Site Code", 404, 34, 140, 32);
                // The handler reads _status when clicked, after the constructor has assigned it
                // further down, so the later assignment is fine.
                copy.Click += (s, e) => { Clipboard.SetText(siteCode.Text); _status.Text = "Site code copied."; };
                codeBox.Controls.Add(copy);

                Controls.Add(new Label { Left = 30, Top = 226, Width = 560, Height = 20, Text = "Activation code", ForeColor = Color.FromArgb(75, 75, 75), Font = new Font("Segoe UI Semibold", 9F) });
                _activationCode = new TextBox { Left = 30, Top = 250, Width = 560, Height = 82, Multiline = true, ScrollBars = ScrollBars.Vertical, BorderStyle = BorderStyle.FixedSingle, Font = new Font("Consolas", 9F) };
                Controls.Add(_activationCode);

                var activate = PrimaryButton("Activate", 360, 350, 110, 36);
                activate.Click += ActivateClicked;
                Controls.Add(activate);
                var close = SecondaryButton("Close", 480, 350, 110, 36);
                close.Click += (s, e) => { DialogResult = DialogResult.Cancel; Close(); };
                Controls.Add(close);

                // Starts with the validation failure reason passed in by Check so the user sees
                // why activation is needed.
                _status = new Label { Left = 30, Top = 354, Width = 310, Height = 46, Text = reason, ForeColor = Color.FromArgb(95, 95, 95) };
                Controls.Add(_status);
            }

            /// <summary>
            /// On success, confirm and close with OK; on failure, keep the dialog open and show the
            /// message both in the status label and in a box.
            /// </summary>
            private void ActivateClicked(object sender, EventArgs e)
            {
                string message;
                if (LicenseGate.TryActivate(_productId, _activationCode.Text, out message))
                {
                    MessageBox.Show(this, message, "Activated", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    DialogResult = DialogResult.OK;
                    Close();
                    return;
                }
                _status.Text = message;
                MessageBox.Show(this, message, "Activation Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            private Button PrimaryButton(string text, int left, int top, int width, int height)
            {
                var button = new Button
                {
                    Left = left, Top = top, Width = width, Height = height,
                    Text = text, BackColor = _accent, ForeColor = Color.White,
                    FlatStyle = FlatStyle.Flat, Font = new Font("Segoe UI Semibold", 9F)
                };
                button.FlatAppearance.BorderSize = 0;
                return button;
            }

            private static Button SecondaryButton(string text, int left, int top, int width, int height)
            {
                var button = new Button
                {
                    Left = left, Top = top, Width = width, Height = height,
                    Text = text, BackColor = Color.FromArgb(242, 242, 242),
                    ForeColor = Color.FromArgb(35, 35, 35), FlatStyle = FlatStyle.Flat,
                    Font = new Font("Segoe UI", 9F)
                };
                button.FlatAppearance.BorderColor = Color.FromArgb(205, 205, 205);
                return button;
            }
        }

        /// <summary>
        /// Dialog that collects an account code for the online check; the caller reads AccountCode
        /// after an OK result and saves it itself.
        /// </summary>
        private sealed class AccountCodeForm : Form
        {
            private readonly TextBox _accountCode;
            private readonly Label _status;
            private readonly Color _accent = Color.FromArgb(0x00, 0x5C, 0xB9);
            private readonly Color _text = Color.FromArgb(0x23, 0x23, 0x23);

            public AccountCodeForm(string productId, OnlineSettings settings)
            {
                // The title uses AppName from the settings, falling back to the product id when
                // blank.
                var appName = string.IsNullOrWhiteSpace(settings.AppName) ? productId : settings.AppName;
                Text = "Connect " + appName;
                StartPosition = FormStartPosition.CenterScreen;
                FormBorderStyle = FormBorderStyle.FixedDialog;
                MaximizeBox = false;
                MinimizeBox = false;
                BackColor = Color.White;
                Font = new Font("Segoe UI", 9F);
                ClientSize = new Size(560, 300);

                Controls.Add(new Label { Left = 28, Top = 24, Width = 500, Height = 34, Text = "Connect " + appName, ForeColor = _text, Font = new Font("Segoe UI Semibold", 18F) });
                Controls.Add(new Label { Left = 30, Top = 66, Width = 500, Height = 48, Text = "Enter the SOLVERO account code for this customer. This connects the program to subscription and update checks.", ForeColor = Color.FromArgb(85, 85, 85) });

                var codeBox = new Panel { Left = 28, Top = 126, Width = 504, Height = 78, BackColor = Color.FromArgb(246, 248, 250) };
                Controls.Add(codeBox);
                codeBox.Controls.Add(new Label { Left = 14, Top = 13, Width = 460, Height = 20, Text = "SOLVERO account code", ForeColor = Color.FromArgb(75, 75, 75), Font = new Font("Segoe UI Semibold", 9F) });
                _accountCode = new TextBox { Left = 14, Top = 39, Width = 300, Height = 26, BorderStyle = BorderStyle.FixedSingle, Font = new Font("Consolas", 11F) };
                codeBox.Controls.Add(_accountCode);

                var save = PrimaryButton("Save", 306, 226, 100, 36);
                save.Click += SaveClicked;
                Controls.Add(save);
                var close = SecondaryButton("Close", 420, 226, 100, 36);
                close.Click += (s, e) => { DialogResult = DialogResult.Cancel; Close(); };
                Controls.Add(close);

                _status = new Label { Left = 30, Top = 228, Width = 260, Height = 44, Text = "", ForeColor = Color.FromArgb(95, 95, 95) };
                Controls.Add(_status);
            }

            /// <summary>
            /// Trimmed text of the box; this is what SaveClicked checks and what
            /// ResolveOnlineAccountCode saves.
            /// </summary>
            public string AccountCode
            {
                get { return (_accountCode.Text ?? "").Trim(); }
            }

            /// <summary>
            /// A blank code keeps the dialog open with a hint; otherwise it closes with OK without
            /// any server check.
            /// </summary>
            private void SaveClicked(object sender, EventArgs e)
            {
                if (string.IsNullOrWhiteSpace(AccountCode))
                {
                    _status.Text = "Enter the account code.";
                    return;
                }
                DialogResult = DialogResult.OK;
                Close();
            }

            private Button PrimaryButton(string text, int left, int top, int width, int height)
            {
                var button = new Button
                {
                    Left = left, Top = top, Width = width, Height = height,
                    Text = text, BackColor = _accent, ForeColor = Color.White,
                    FlatStyle = FlatStyle.Flat, Font = new Font("Segoe UI Semibold", 9F)
                };
                button.FlatAppearance.BorderSize = 0;
                return button;
            }

            private static Button SecondaryButton(string text, int left, int top, int width, int height)
            {
                var button = new Button
                {
                    Left = left, Top = top, Width = width, Height = height,
                    Text = text, BackColor = Color.FromArgb(242, 242, 242),
                    ForeColor = Color.FromArgb(35, 35, 35), FlatStyle = FlatStyle.Flat,
                    Font = new Font("Segoe UI", 9F)
                };
                button.FlatAppearance.BorderColor = Color.FromArgb(205, 205, 205);
                return button;
            }
        }

        /// <summary>
        /// Receipt-number activation dialog: calls TryActivateWithEtsyReceipt with the settings
        /// given by Check and closes with OK on success.
        /// </summary>
        private sealed class EtsyActivationForm : Form
        {
            private readonly string _productId;
            private readonly OnlineSettings _settings;
            private readonly TextBox _receiptNumber;
            private readonly Label _status;
            private readonly Button _activate;
            private readonly Color _accent = Color.FromArgb(0x00, 0x5C, 0xB9);
            private readonly Color _text = Color.FromArgb(0x23, 0x23, 0x23);

            public EtsyActivationForm(string productId, OnlineSettings settings, string reason)
            {
                _productId = productId;
                _settings = settings;
                var appName = string.IsNullOrWhiteSpace(settings.AppName) ? productId : settings.AppName;
                Text = "Activate " + appName;
                StartPosition = FormStartPosition.CenterScreen;
                FormBorderStyle = FormBorderStyle.FixedDialog;
                MaximizeBox = false;
                MinimizeBox = false;
                BackColor = Color.White;
                Font = new Font("Segoe UI", 9F);
                ClientSize = new Size(620, 390);

                Controls.Add(new Label { Left = 28, Top = 24, Width = 560, Height = 34, Text = "Activate " + appName, ForeColor = _text, Font = new Font("Segoe UI Semibold", 18F) });
                Controls.Add(new Label { Left = 30, Top = 66, Width = 560, Height = 48, Text = "Enter the Etsy receipt number from your purchase. The program will verify the order online and activate this computer.", ForeColor = Color.FromArgb(85, 85, 85) });

                var box = new Panel { Left = 28, Top = 126, Width = 564, Height = 136, BackColor = Color.FromArgb(246, 248, 250) };
                Controls.Add(box);
                box.Controls.Add(new Label { Left = 14, Top = 16, Width = 520, Height = 20, Text = "Etsy receipt number", ForeColor = Color.FromArgb(75, 75, 75), Font = new Font("Segoe UI Semibold", 9F) });
                _receiptNumber = new TextBox { Left = 14, Top = 42, Width = 320, Height = 26, BorderStyle = BorderStyle.FixedSingle, Font = new Font("Consolas", 11F) };
                box.Controls.Add(_receiptNumber);
                box.Controls.Add(new Label { Left = 14, Top = 82, Width = 520, Height = 40, Text = "This is the receipt number shown in Etsy Orders, not the listing number.", ForeColor = Color.FromArgb(85, 85, 85) });
                _activate = PrimaryButton("Activate Online", 350, 38, 158, 34);
                _activate.Click += ActivateClicked;
                box.Controls.Add(_activate);

                var close = SecondaryButton("Close", 480, 296, 110, 36);
                close.Click += (s, e) => { DialogResult = DialogResult.Cancel; Close(); };
                Controls.Add(close);

                _status = new Label { Left = 30, Top = 292, Width = 430, Height = 62, Text = reason, ForeColor = Color.FromArgb(95, 95, 95) };
                Controls.Add(_status);
            }

            /// <summary>
            /// The button is disabled and the form repainted before the blocking network call so
            /// the status text is visible and a second click cannot start another request; it is
            /// re-enabled only on failure.
            /// </summary>
            private void ActivateClicked(object sender, EventArgs e)
            {
                _activate.Enabled = false;
                _status.Text = "Checking Etsy order...";
                Refresh();
                string message;
                if (LicenseGate.TryActivateWithEtsyReceipt(_productId, _settings, _receiptNumber.Text, out message))
                {
                    MessageBox.Show(this, message, "Activated", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    DialogResult = DialogResult.OK;
                    Close();
                    return;
                }
                _activate.Enabled = true;
                _status.Text = message;
                MessageBox.Show(this, message, "Activation Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            private Button PrimaryButton(string text, int left, int top, int width, int height)
            {
                var button = new Button
                {
                    Left = left, Top = top, Width = width, Height = height,
                    Text = text, BackColor = _accent, ForeColor = Color.White,
                    FlatStyle = FlatStyle.Flat, Font = new Font("Segoe UI Semibold", 9F)
                };
                button.FlatAppearance.BorderSize = 0;
                return button;
            }

            private static Button SecondaryButton(string text, int left, int top, int width, int height)
            {
                var button = new Button
                {
                    Left = left, Top = top, Width = width, Height = height,
                    Text = text, BackColor = Color.FromArgb(242, 242, 242),
                    ForeColor = Color.FromArgb(35, 35, 35), FlatStyle = FlatStyle.Flat,
                    Font = new Font("Segoe UI", 9F)
                };
                button.FlatAppearance.BorderColor = Color.FromArgb(205, 205, 205);
                return button;
            }
        }

        /// <summary>
        /// Immutable outcome of a validation step; Ok carries an empty message and Fail carries the
        /// text shown to the user.
        /// </summary>
        private sealed class ValidationResult
        {
            public bool Valid { get; private set; }
            public string Message { get; private set; }

            public static ValidationResult Ok()
            {
                return new ValidationResult { Valid = true, Message = "" };
            }

            public static ValidationResult Fail(string message)
            {
                return new ValidationResult { Valid = false, Message = message };
            }
        }

        /// <summary>
        /// Values from solvero-online.xml under /SolveroOnline; missing strings become "" and
        /// missing flags false.
        /// </summary>
        private sealed class OnlineSettings
        {
            public string ApiUrl;
            public string ApiKey;
            public string AccountCode;
            public string ProductId;
            public string InstalledVersion;
            public string AppName;
            public string ActivationMode;
            public string EtsyOrderApiUrl;
            /// <summary>
            /// ActivationMode is compared ignoring case; a value other than EtsyReceipt or
            /// OnlineAccount makes both properties false.
            /// </summary>
            public bool UseEtsyReceiptActivation { get { return string.Equals(ActivationMode, "EtsyReceipt", StringComparison.OrdinalIgnoreCase); } }
            public bool UseOnlineAccountActivation { get { return string.Equals(ActivationMode, "OnlineAccount", StringComparison.OrdinalIgnoreCase); } }
            public bool ShowErrors;
            public bool ShowContentDisabled;
            public bool BlockWhenOnlineDenied;
            public bool RequireAccountCode;

            /// <summary>
            /// Throws if the file is missing or not well-formed XML; callers catch this.
            /// </summary>
            public static OnlineSettings Load(string path)
            {
                var doc = new XmlDocument();
                doc.Load(path);
                return new OnlineSettings
                {
                    ApiUrl = Read(doc, "/SolveroOnline/ApiUrl"),
                    ApiKey = Read(doc, "/SolveroOnline/ApiKey"),
                    AccountCode = Read(doc, "/SolveroOnline/AccountCode"),
                    ProductId = Read(doc, "/SolveroOnline/ProductId"),
                    InstalledVersion = Read(doc, "/SolveroOnline/InstalledVersion"),
                    AppName = Read(doc, "/SolveroOnline/AppName"),
                    ActivationMode = Read(doc, "/SolveroOnline/ActivationMode"),
                    EtsyOrderApiUrl = Read(doc, "/SolveroOnline/EtsyOrderApiUrl"),
                    ShowErrors = ReadBool(doc, "/SolveroOnline/ShowErrors"),
                    ShowContentDisabled = ReadBool(doc, "/SolveroOnline/ShowContentDisabled"),
                    BlockWhenOnlineDenied = ReadBool(doc, "/SolveroOnline/BlockWhenOnlineDenied"),
                    RequireAccountCode = ReadBool(doc, "/SolveroOnline/RequireAccountCode")
                };
            }

            private static string Read(XmlDocument doc, string xpath)
            {
                var node = doc.SelectSingleNode(xpath);
                return node == null ? "" : node.InnerText.Trim();
            }

            /// <summary>
            /// Only "true", "yes" or "1" (any case) count as true; any other text, including a
            /// blank value, is false.
            /// </summary>
            private static bool ReadBool(XmlDocument doc, string xpath)
            {
                var value = Read(doc, xpath);
                return string.Equals(value, "true", StringComparison.OrdinalIgnoreCase) ||
                       string.Equals(value, "yes", StringComparison.OrdinalIgnoreCase) ||
                       string.Equals(value, "1", StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// Fields of the JSON reply from the status endpoint; absent keys leave strings "" and
        /// flags false.
        /// </summary>
        private sealed class OnlineCheckResult
        {
            public bool Ok;
            public string Message;
            public bool ContentEnabled;
            public bool UpdateAvailable;
            public string LatestVersion;
            public string UpdateUrl;
            public string UpdateSha256;

            /// <summary>
            /// Deserialises the reply into a key/value dictionary; a reply that is not a JSON
            /// object throws, which CheckOnlineStatus catches.
            /// </summary>
            public static OnlineCheckResult Parse(string json)
            {
                var serializer = new JavaScriptSerializer();
                var values = serializer.Deserialize<Dictionary<string, object>>(json);
                return new OnlineCheckResult
                {
                    Ok = GetBool(values, "ok"),
                    Message = GetString(values, "message"),
                    ContentEnabled = GetBool(values, "content_enabled"),
                    UpdateAvailable = GetBool(values, "update_available"),
                    LatestVersion = GetString(values, "latest_version"),
                    UpdateUrl = GetString(values, "update_url"),
                    UpdateSha256 = GetString(values, "update_sha256")
                };
            }

            /// <summary>
            /// Returns "" for a missing or null key, otherwise the value's ToString, so a number
            /// such as 2 becomes "2".
            /// </summary>
            public static string GetString(Dictionary<string, object> values, string name)
            {
                object value;
                if (!values.TryGetValue(name, out value) || value == null)
                {
                    return "";
                }
                return value.ToString();
            }

            /// <summary>
            /// Accepts a JSON boolean, or a value whose text is "true" or "1", so the number 1 and
            /// the string "1" both read as true; anything else is false.
            /// </summary>
            public static bool GetBool(Dictionary<string, object> values, string name)
            {
                object value;
                if (!values.TryGetValue(name, out value) || value == null)
                {
                    return false;
                }
                if (value is bool)
                {
                    return (bool)value;
                }
                return string.Equals(value.ToString(), "true", StringComparison.OrdinalIgnoreCase) ||
                       string.Equals(value.ToString(), "1", StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// Reply of the receipt activation endpoint; reuses the same key readers so missing keys
        /// mean not ok and an empty message.
        /// </summary>
        private sealed class EtsyOrderResult
        {
            public bool Ok;
            public string Message;

            public static EtsyOrderResult Parse(string json)
            {
                var serializer = new JavaScriptSerializer();
                var values = serializer.Deserialize<Dictionary<string, object>>(json);
                return new EtsyOrderResult
                {
                    Ok = OnlineCheckResult.GetBool(values, "ok"),
                    Message = OnlineCheckResult.GetString(values, "message")
                };
            }
        }

        /// <summary>
        /// Status-only window shown during the blocking update download; with no control box the
        /// user cannot close it while DownloadFile runs.
        /// </summary>
        private sealed class DownloadProgressForm : Form
        {
            public DownloadProgressForm(string fileName)
            {
                Text = "Downloading Update";
                StartPosition = FormStartPosition.CenterScreen;
                FormBorderStyle = FormBorderStyle.FixedDialog;
                MaximizeBox = false;
                MinimizeBox = false;
                ControlBox = false;
                BackColor = Color.White;
                Font = new Font("Segoe UI", 9F);
                ClientSize = new Size(430, 118);

                Controls.Add(new Label { Left = 22, Top = 20, Width = 386, Height = 24, Text = "Downloading update...", Font = new Font("Segoe UI Semibold", 11F) });
                Controls.Add(new Label { Left = 22, Top = 52, Width = 386, Height = 42, Text = fileName + "\r\nPlease wait. The installer will be verified before it can run.", ForeColor = Color.FromArgb(80, 80, 80) });
            }
        }
    }
}
