// Stand-in for the Google Authenticator two-factor package that 023 calls (TwoFactorAuthenticator,
// SetupCode), which no registry here serves. The TOTP work is handed on to Otp.NET, the QR image
// to QRCoder; the image is served as a data: URL, no outside host is asked.
using System;
using System.Text;
using OtpNet;
using QRCoder;

/// <summary>
/// What an authenticator app needs to enrol an account: the key to type in and the QR image.
/// </summary>
public class SetupCode
{
    public string Account { get; internal set; }
    public string ManualEntryKey { get; internal set; }
    public string QrCodeSetupImageUrl { get; internal set; }
}

/// <summary>
/// Time-based one-time codes (30 s, 6 digits, SHA-1) over the UTF-8 bytes of an account's secret key.
/// </summary>
public class TwoFactorAuthenticator
{
    /// <summary>How far the client's clock may be off; one 30 s step unless set.</summary>
    public TimeSpan DefaultClockDriftTolerance { get; set; }

    public TwoFactorAuthenticator()
    {
        DefaultClockDriftTolerance = TimeSpan.FromSeconds(30);
    }

    /// <summary>
    /// The manual key (Base32 of the secret) and the otpauth QR code as a PNG data: URL of about
    /// the given width. useHttps is kept for the callers: the image is never fetched from a host.
    /// </summary>
    public SetupCode GenerateSetupCode(string issuer, string accountTitleNoSpaces, string accountSecretKey, int qrPixelsWidth, int qrPixelsHeight, bool useHttps)
    {
        string key = Base32Encoding.ToString(Encoding.UTF8.GetBytes(accountSecretKey)).TrimEnd('=');
        string uri = new OtpUri(OtpType.Totp, key, accountTitleNoSpaces, issuer).ToString();
        using (QRCodeData data = new QRCodeGenerator().CreateQrCode(uri, QRCodeGenerator.ECCLevel.M))
        {
            int pixelsPerModule = Math.Max(1, Math.Min(qrPixelsWidth, qrPixelsHeight) / data.ModuleMatrix.Count);
            byte[] png = new PngByteQRCode(data).GetGraphic(pixelsPerModule);
            return new SetupCode
            {
                Account = accountTitleNoSpaces,
                ManualEntryKey = key,
                QrCodeSetupImageUrl = "data:image/png;base64," + Convert.ToBase64String(png)
            };
        }
    }

    /// <summary>
    /// True when the code is the account's current one, or one within DefaultClockDriftTolerance.
    /// </summary>
    public bool ValidateTwoFactorPIN(string accountSecretKey, string twoFactorCodeFromClient)
    {
        int steps = (int)(DefaultClockDriftTolerance.TotalSeconds / 30);
        long matched;
        return new Totp(Encoding.UTF8.GetBytes(accountSecretKey)).VerifyTotp(twoFactorCodeFromClient.Trim(), out matched, new VerificationWindow(steps, steps));
    }
}
