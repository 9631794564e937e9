/*
 * Decides whether a release offered by a server should be installed, and returns a Decision with a
 * reason text. Decide first compares versions without trusting anything. Only then does it
 * base64-decode the signed manifest and check it against any built-in P-256 key. After that it
 * cross-checks the signed product, version, file name, size and hash against the server's unsigned
 * wrapper. The other static helpers parse keys, manifests, answers and versions, hash a stream and
 * judge freshness. None of them hold state between calls.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Text;

namespace ElveNix.Updater
{
    /// <summary>
    /// Signed release details, read from JSON. DataContractJsonSerializer does not run the property
    /// initializers, so absent members come back null rather than "", and the checks in Decide must
    /// tolerate null.
    /// </summary>
    [DataContract]
    public sealed class Manifest
    {
        [DataMember(Name = "product")] public string Product { get; set; } = "";
        [DataMember(Name = "version")] public string Version { get; set; } = "";
        [DataMember(Name = "file")] public string File { get; set; } = "";
        [DataMember(Name = "size")] public long Size { get; set; }
        [DataMember(Name = "sha256")] public string Sha256 { get; set; } = "";
        [DataMember(Name = "published")] public string Published { get; set; } = "";
        [DataMember(Name = "commit")] public string Commit { get; set; } = "";
        [DataMember(Name = "pinned")] public bool Pinned { get; set; }
    }

    /// <summary>
    /// Unsigned wrapper from the server. Manifest and Signature hold base64 text, and only the
    /// decoded Manifest bytes are covered by the signature, so an older release is installed only
    /// when the signed manifest is pinned too.
    /// </summary>
    [DataContract]
    public sealed class ServerAnswer
    {
        [DataMember(Name = "wanted")] public string Wanted { get; set; } = "";
        [DataMember(Name = "url")] public string Url { get; set; } = "";
        [DataMember(Name = "manifest")] public string Manifest { get; set; } = "";
        [DataMember(Name = "signature")] public string Signature { get; set; } = "";
        [DataMember(Name = "ring")] public string Ring { get; set; } = "";
        [DataMember(Name = "pinned")] public bool Pinned { get; set; }
        [DataMember(Name = "reason")] public string Reason { get; set; } = "";
    }

    // Pure decisions, kept pure so they are testable and auditable.
    public static class ReleaseCheck
    {
        /// <summary>
        /// Compared ordinally with the signed manifest's product, so case matters.
        /// </summary>
        public const string Product = "ElveNix";

        // Upper bound on the size a signed manifest may claim.
        public const long MaxMsiBytes = 400L * 1024 * 1024;

        /// <summary>
        /// The checks run in a fixed order. Empty offer, malformed version, equal version and
        /// newer-unpinned return before any key or signature work. Every failure after that is
        /// Refuse, and manifest is set only on Install.
        /// </summary>
        public static Decision Decide(
            ServerAnswer answer, string installedVersion,
            byte[][] trustedKeys,
            out Manifest manifest, out string why)
        {
            manifest = null;
            why = "";
            // A null answer (ParseAnswer on JSON "null") lands here too, and a server Reason is
            // passed through only when present.
            if (answer == null || string.IsNullOrWhiteSpace(answer.Wanted))
            {
                why = answer == null || string.IsNullOrWhiteSpace(answer.Reason)
                    ? "nothing offered"
                    : answer.Reason;
                return Decision.NothingOffered;
            }
            Version w;
            if (!TryParseVersion(answer.Wanted, out w))
            {
                why = "server offered a malformed version";
                return Decision.Refuse;
            }
            Version have;
            // The result is ignored. If installedVersion is empty or malformed, have stays null,
            // both comparisons are skipped and the offer is treated like a fresh install.
            TryParseVersion(installedVersion, out have);
            if (have != null && have.CompareTo(w) == 0)
            {
                why = "up to date";
                return Decision.UpToDate;
            }
            if (have != null && have.CompareTo(w) > 0 && !answer.Pinned)
            {
                why = installedVersion + " is newer than the release offered (" + answer.Wanted +
                      ") and nothing is pinned";
                return Decision.KeepNewer;
            }

            // An empty array here usually comes from ParseKeys finding no valid line.
            if (trustedKeys == null || trustedKeys.Length == 0)
            {
                why = "no release key built into this updater";
                return Decision.Refuse;
            }
            byte[] manifestRaw, sig;
            try
            {
                manifestRaw = Convert.FromBase64String(answer.Manifest ?? "");
                sig = Convert.FromBase64String(answer.Signature ?? "");
            }
            catch (FormatException)
            {
                why = "manifest or signature is not base64";
                return Decision.Refuse;
            }
            // Any trusted release key may sign.
            if (!VerifyAny(trustedKeys, manifestRaw, sig))
            {
                why = "release signature does not verify";
                return Decision.Refuse;
            }
            Manifest m;
            // The signature is verified over the raw bytes before parsing, so the JSON parser only
            // ever sees signed input.
            try { m = ParseManifest(manifestRaw); }
            catch (Exception e) { why = "signed manifest unreadable: " + e.Message; return Decision.Refuse; }

            // The server's own claim, and the signed manifest, must agree.  A
            // man in the middle could swap the wrapper's version line while
            // leaving the manifest intact, but then the numbers disagree and we
            // stop.
            if (m.Product != Product) { why = "signed manifest is not for ElveNix"; return Decision.Refuse; }
            if (m.Version != answer.Wanted) { why = "server offered " + answer.Wanted + " but the signed manifest is for " + m.Version; return Decision.Refuse; }
            if (have != null && have.CompareTo(w) > 0 && !m.Pinned) { why = "the signed manifest for the older " + m.Version + " is not pinned"; return Decision.Refuse; }
            // The file name is constrained here before anything uses it, so a
            // crafted name cannot point outside our own folder.  The download
            // address comes from the server's wrapper and must be https.
            if (!IsSafeFileName(m.File)) { why = "signed manifest has an unsafe file name"; return Decision.Refuse; }
            // A missing "size" deserialises as 0 and is refused.
            if (m.Size <= 0 || m.Size > MaxMsiBytes) { why = "signed manifest has an implausible size"; return Decision.Refuse; }
            if (!IsHex64(m.Sha256)) { why = "signed manifest has no valid sha256"; return Decision.Refuse; }
            if (!Uri.TryCreate(answer.Url, UriKind.Absolute, out Uri u) || u.Scheme != Uri.UriSchemeHttps)
            {
                why = "download address is not https";
                return Decision.Refuse;
            }
            manifest = m;
            why = have != null && have.CompareTo(w) > 0
                ? "pinned: " + installedVersion + " -> " + m.Version + " (older)"
                : (string.IsNullOrEmpty(installedVersion) ? "not installed" : installedVersion) + " -> " + m.Version;
            return Decision.Install;
        }

        // True if ANY of the given keys verifies the signature.
        public static bool VerifyAny(byte[][] keys, byte[] data, byte[] signature)
        {
            // Returns at the first key that verifies. A null or malformed entry simply fails
            // Verify and the loop moves on.
            foreach (var k in keys)
                if (Verify(k, data, signature)) return true;
            return false;
        }

        // publicXY is the 64 bytes "X||Y" of a P-256 public key.  Signature is
        // 64 bytes R||S (IEEE P1363).
        public static bool Verify(byte[] publicXY, byte[] data, byte[] signature)
        {
            // Any length other than exactly 64 fails without throwing. A DER-encoded signature is
            // therefore always rejected.
            if (publicXY == null || publicXY.Length != 64) return false;
            if (signature == null || signature.Length != 64) return false;
            if (data == null) return false;
            try
            {
                // The first 32 bytes become X and the next 32 become Y, each big-endian. Mono has
                // no ECDsa, so BouncyCastle checks the point and the signature.
                var c = Org.BouncyCastle.Asn1.Nist.NistNamedCurves.GetByName("P-256");
                var q = c.Curve.ValidatePoint(new Org.BouncyCastle.Math.BigInteger(1, publicXY, 0, 32),
                                              new Org.BouncyCastle.Math.BigInteger(1, publicXY, 32, 32));
                var ec = new Org.BouncyCastle.Crypto.Signers.ECDsaSigner();
                ec.Init(false, new Org.BouncyCastle.Crypto.Parameters.ECPublicKeyParameters(q,
                    new Org.BouncyCastle.Crypto.Parameters.ECDomainParameters(c.Curve, c.G, c.N, c.H)));
                // The signature is over the SHA-256 of data, so the caller passes the message.
                using (var h = SHA256.Create())
                    return ec.VerifySignature(h.ComputeHash(data),
                        new Org.BouncyCastle.Math.BigInteger(1, signature, 0, 32),
                        new Org.BouncyCastle.Math.BigInteger(1, signature, 32, 32));
            }
            catch (ArgumentException)
            {
                // A point that is not on the curve throws, and that counts as a failed
                // verification.
                return false;
            }
        }

        // One base64 64-byte X||Y public key per line; '#' starts a comment.
        public static byte[][] ParseKeys(string text)
        {
            var list = new System.Collections.Generic.List<byte[]>();
            // Trim also strips the '\r' of CRLF text. A null text yields an empty array.
            foreach (var raw in (text ?? "").Split('\n'))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                try
                {
                    var k = Convert.FromBase64String(line);
                    // Lines that are not base64, or that decode to something other than 64 bytes,
                    // are dropped silently rather than failing the whole file.
                    if (k.Length == 64) list.Add(k);
                }
                catch (FormatException) { }
            }
            return list.ToArray();
        }

        /// <summary>
        /// Throws on malformed JSON. Decide catches that and refuses.
        /// </summary>
        public static Manifest ParseManifest(byte[] bytes)
        {
            using (var ms = new MemoryStream(bytes))
            {
                var ser = new DataContractJsonSerializer(typeof(Manifest));
                var m = (Manifest)ser.ReadObject(ms);
                if (m == null) throw new InvalidDataException("empty manifest");
                return m;
            }
        }

        /// <summary>
        /// May return null, and it propagates parser exceptions to the caller.
        /// </summary>
        public static ServerAnswer ParseAnswer(byte[] json)
        {
            using (var ms = new MemoryStream(json))
            {
                var ser = new DataContractJsonSerializer(typeof(ServerAnswer));
                return (ServerAnswer)ser.ReadObject(ms);
            }
        }

        // Four dotted parts.  System.Version.TryParse accepts "1.2" too, and a
        // missing part compares as zero, which would let a short string
        // silently equal a real version.
        public static bool TryParseVersion(string s, out Version v)
        {
            v = null;
            s = (s ?? "").Trim();
            if (s.Split('.').Length != 4) return false;
            return Version.TryParse(s, out v);
        }

        public static bool IsSafeFileName(string f)
        {
            // The 80-character limit is inclusive.
            if (string.IsNullOrEmpty(f) || f.Length > 80) return false;
            if (f.StartsWith(".")) return false;
            // Only ASCII letters, digits, '.', '-' and '_' pass, so separators such as '/', '\\'
            // or ':' are rejected.
            foreach (char c in f)
                if (!((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9') ||
                      c == '.' || c == '-' || c == '_'))
                    return false;
            // "setup.MSI" passes, while "setup.msi.exe" and ".msi" fail, the latter through the
            // leading-dot check.
            return f.EndsWith(".msi", StringComparison.OrdinalIgnoreCase);
        }

        // A message that is signed but whose hash is not one is not something
        // we will act on.
        public static bool IsHex64(string s)
        {
            // 64 hex characters encode the 32 bytes of a SHA-256 digest. Either case is accepted.
            if (s == null || s.Length != 64) return false;
            foreach (char c in s)
                if (!(c >= '0' && c <= '9') && !(c >= 'a' && c <= 'f') && !(c >= 'A' && c <= 'F'))
                    return false;
            return true;
        }

        /// <summary>
        /// Reads the stream from its current position to the end and does not rewind or dispose it.
        /// </summary>
        public static string Sha256Hex(Stream s)
        {
            using (var h = SHA256.Create())
            {
                byte[] d = h.ComputeHash(s);
                var sb = new StringBuilder(64);
                // Each byte becomes two lowercase hex digits, giving 64 characters in all.
                foreach (byte b in d) sb.Append(b.ToString("x2"));
                return sb.ToString();
            }
        }

        // freshSeconds is a tolerance for a clock that is a few seconds off;
        // the upper bound catches a clock that has moved forward a lot.
        public static bool IsFresh(DateTime lastWriteUtc, DateTime nowUtc, int freshSeconds)
        {
            // For example, with now at 12:00:00 and freshSeconds 30, a write time is fresh if it
            // is after 11:59:30 and no later than 12:05:00.
            return lastWriteUtc > nowUtc.AddSeconds(-freshSeconds) &&
                   lastWriteUtc <= nowUtc.AddMinutes(5);
        }
    }
}
