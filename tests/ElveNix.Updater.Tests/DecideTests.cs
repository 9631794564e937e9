/*
 * Tests ReleaseCheck.Decide against server answers built in the test itself. Before each test,
 * SetUp makes a fresh P-256 key pair and parses its public point into the trusted key list. Offer
 * signs a manifest with that key and wraps it in the answer JSON that ParseAnswer reads. The tests
 * cover installing a signed newer release or a signed pinned one; declining missing, equal, older
 * or outer-only-pinned offers; and refusing bad signatures, malformed versions and unsafe file
 * names.
 */
using System;
using System.Text;
using ElveNix.Updater;
using NUnit.Framework;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;

public class DecideTests
{
    static readonly ECDomainParameters Curve = Domain();
    ECPrivateKeyParameters _priv;
    byte[][] _keys;

    static ECDomainParameters Domain()
    {
        var c = NistNamedCurves.GetByName("P-256");
        return new ECDomainParameters(c.Curve, c.G, c.N, c.H);
    }

    /// <summary>
    /// Left-pads the unsigned big-endian bytes to 32. For example, a 31-byte value is copied at
    /// offset 1, which leaves one leading zero byte. P-256 coordinates and signature halves fit in
    /// 32 bytes.
    /// </summary>
    static byte[] Fixed32(BigInteger v)
    {
        var b = v.ToByteArrayUnsigned();
        var o = new byte[32];
        Buffer.BlockCopy(b, 0, o, 32 - b.Length, b.Length);
        return o;
    }

    [SetUp]
    public void MakeKeyPair()
    {
        var gen = new ECKeyPairGenerator();
        gen.Init(new ECKeyGenerationParameters(Curve, new SecureRandom()));
        var pair = gen.GenerateKeyPair();
        _priv = (ECPrivateKeyParameters)pair.Private;
        // Normalize gives affine coordinates. The key text has a # line, then the base64 of the
        // 64-byte X followed by Y, ending in CRLF.
        var q = ((ECPublicKeyParameters)pair.Public).Q.Normalize();
        var xy = new byte[64];
        Buffer.BlockCopy(Fixed32(q.AffineXCoord.ToBigInteger()), 0, xy, 0, 32);
        Buffer.BlockCopy(Fixed32(q.AffineYCoord.ToBigInteger()), 0, xy, 32, 32);
        _keys = ReleaseCheck.ParseKeys("# release key\n" + Convert.ToBase64String(xy) + "\r\n");
    }

    /// <summary>
    /// Signs the SHA-256 digest with ECDSA and returns r then s, each padded to 32 bytes, 64 in
    /// all.
    /// </summary>
    byte[] Sign(byte[] data)
    {
        var d = new Sha256Digest();
        var h = new byte[32];
        d.BlockUpdate(data, 0, data.Length);
        d.DoFinal(h, 0);
        var s = new ECDsaSigner();
        s.Init(true, _priv);
        var rs = s.GenerateSignature(h);
        var sig = new byte[64];
        Buffer.BlockCopy(Fixed32(rs[0]), 0, sig, 0, 32);
        Buffer.BlockCopy(Fixed32(rs[1]), 0, sig, 32, 32);
        return sig;
    }

    /// <summary>
    /// The pin flag appears twice: signedPin goes inside the signed manifest, while pinned sits in
    /// the unsigned outer answer. The manifest bytes are base64-encoded in the answer, and the
    /// default signature covers exactly those bytes.
    /// </summary>
    ServerAnswer Offer(string version, string file = "ElveNix-1.2.0.0.msi", byte[] signature = null,
                       string pinned = "false", string signedPin = "false")
    {
        var manifest = Encoding.UTF8.GetBytes("{\"product\":\"ElveNix\",\"version\":\"" + version +
            "\",\"file\":\"" + file + "\",\"size\":1234,\"sha256\":\"" + new string('a', 64) + "\",\"pinned\":" + signedPin + "}");
        var json = "{\"wanted\":\"" + version + "\",\"url\":\"https://updates.invalid/x.msi\",\"manifest\":\"" +
            Convert.ToBase64String(manifest) + "\",\"signature\":\"" +
            Convert.ToBase64String(signature ?? Sign(manifest)) + "\",\"pinned\":" + pinned + "}";
        return ReleaseCheck.ParseAnswer(Encoding.UTF8.GetBytes(json));
    }

    [Test]
    public void SignedNewerOrSignedPinnedReleaseIsInstalled()
    {
        var d = ReleaseCheck.Decide(Offer("1.2.0.0"), "1.1.0.0", _keys, out var m, out var why);
        Assert.That(d, Is.EqualTo(Decision.Install), why);
        Assert.That(m.File, Is.EqualTo("ElveNix-1.2.0.0.msi"));
        d = ReleaseCheck.Decide(Offer("1.2.0.0", pinned: "true", signedPin: "true"), "1.3.0.0", _keys, out m, out why);
        Assert.That(d, Is.EqualTo(Decision.Install), why);
    }

    [Test]
    public void OffersThatMustNotInstall()
    {
        Manifest m; string why;
        // An answer with only a reason yields NothingOffered, and why carries that reason.
        Assert.That(ReleaseCheck.Decide(ReleaseCheck.ParseAnswer(Encoding.UTF8.GetBytes("{\"reason\":\"none\"}")),
            "1.1.0.0", _keys, out m, out why), Is.EqualTo(Decision.NothingOffered));
        Assert.That(why, Is.EqualTo("none"));
        Assert.That(ReleaseCheck.Decide(Offer("1.2.0.0"), "1.2.0.0", _keys, out m, out why), Is.EqualTo(Decision.UpToDate));
        Assert.That(ReleaseCheck.Decide(Offer("1.2.0.0"), "1.3.0.0", _keys, out m, out why), Is.EqualTo(Decision.KeepNewer));
        // Only the unsigned outer flag says pinned, so the older release is refused.
        Assert.That(ReleaseCheck.Decide(Offer("1.2.0.0", pinned: "true"), "1.3.0.0", _keys, out m, out why), Is.EqualTo(Decision.Refuse));
        Assert.That(why, Is.EqualTo("the signed manifest for the older 1.2.0.0 is not pinned"));
        // A two-part version is refused, and no manifest is handed back.
        Assert.That(ReleaseCheck.Decide(Offer("1.2"), "1.1.0.0", _keys, out m, out why), Is.EqualTo(Decision.Refuse));
        Assert.That(m, Is.Null);
    }

    [Test]
    public void BadSignatureIsRefused()
    {
        // Signed with the trusted key, but over other bytes than the manifest.
        var forged = Sign(Encoding.UTF8.GetBytes("something else"));
        Assert.That(ReleaseCheck.Decide(Offer("1.2.0.0", signature: forged), "1.1.0.0", _keys, out var m, out var why),
            Is.EqualTo(Decision.Refuse));
        Assert.That(why, Is.EqualTo("release signature does not verify"));
        var offCurve = new byte[64];
        offCurve[63] = 1;
        // Verify must return false rather than throw for this 64-byte key and one-byte message.
        Assert.That(ReleaseCheck.Verify(offCurve, new byte[1], forged), Is.False);
    }

    [Test]
    public void UnsafeFileNameIsRefused()
    {
        // Each name, whether it has a parent-directory prefix, a further extension after .msi, or
        // nothing before .msi, gets the same refusal.
        foreach (var f in new[] { "..\\\\evil.msi", "setup.msi.exe", ".msi" })
        {
            Assert.That(ReleaseCheck.Decide(Offer("1.2.0.0", f), "1.1.0.0", _keys, out var m, out var why),
                Is.EqualTo(Decision.Refuse), f);
            Assert.That(why, Is.EqualTo("signed manifest has an unsafe file name"), f);
        }
    }
}
