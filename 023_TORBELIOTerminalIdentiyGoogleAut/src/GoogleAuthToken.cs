using TORBELIO.Terminal.IdentyInterface;
using System;
using System.Collections.Generic;
using TokenTexts = TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation.TokenTexts;
using TokenRetrunvals = TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation.TokenRetrunvals;

namespace TORBELIO.Terminal.IdentiyGoogleAuth
{
    /// <summary>
    /// Token validation with the one-time codes of an authenticator app. The secret of a user comes
    /// from SecretKeyTemplate over the user property GOOGLEAUTH_AUTHCODE, as in the admin panel; the
    /// QR code is hidden once a code was right.
    /// </summary>
    public class GoogleAuthToken : ITerminalTokenValidation
    {
        private IIdentyBase _base;

        /// <summary>The user of each session, from GenerateToken.</summary>
        private readonly Dictionary<Guid, SessionUser> _sessions = new Dictionary<Guid, SessionUser>();

        private class SessionUser
        {
            public ITerminalUserProperty UserProperty;
            public Guid UserSetupID;
            public string Username;
        }

        public bool Init(IIdentyBase Ibase, ITerminalDBHandler DB)
        {
            _base = Ibase;
            return true;
        }

        public Guid ID
        {
            get { return new Guid("5B0E7C1A-3D2F-4E8B-9A61-0C4F2D7E9B13"); }
        }

        private string Setting(string key, string defaultValue)
        {
            return _base == null ? defaultValue : _base.get_Setting(key, defaultValue);
        }

        public bool GenerateToken(Guid SessionID, ITerminalUserProperty UserProperty, Guid UserSetupID, string Username, string Password, string UserData)
        {
            lock (_sessions)
            {
                _sessions[SessionID] = new SessionUser { UserProperty = UserProperty, UserSetupID = UserSetupID, Username = Username ?? "" };
            }
            return true;
        }

        public TokenRetrunvals ValidateToken(Guid SessionID, ITerminalUserProperty UserProperty, Guid UserSetupID, string Username, string Password, string Token, string UserData)
        {
            string secret = SecretKey(UserProperty, UserSetupID, Username, false);
            if (secret == null || string.IsNullOrEmpty(Token))
                return TokenRetrunvals.ResultFail;
            if (!Authenticator().ValidateTwoFactorPIN(secret, Token))
                return TokenRetrunvals.ResultFail;
            UserProperty.set_UserProperty("GOOGLEAUTH_ShowQR", true, false);
            return TokenRetrunvals.ResultSuccessful;
        }

        /// <summary>
        /// The QR code PNG for the session's user (empty before GenerateToken).
        /// </summary>
        public byte[] TokenQRPng(Guid SessionID)
        {
            SessionUser user;
            lock (_sessions)
            {
                if (!_sessions.TryGetValue(SessionID, out user))
                    return new byte[0];
            }
            string secret = SecretKey(user.UserProperty, user.UserSetupID, user.Username, true);
            string account = GenerateKey(Setting("AccountTitleTemplate", "%AUTHID%"), AuthID(user.UserProperty, true), user.UserSetupID, user.Username);
            int width, height;
            if (!int.TryParse(Setting("QRCodeWidth", "170"), out width)) width = 150;
            if (!int.TryParse(Setting("QRCodeHeight", "170"), out height)) height = 150;
            string url = Authenticator().GenerateSetupCode(Setting("Issuer", "BSaaS Account Authentication"), account, secret, width, height, true).QrCodeSetupImageUrl;
            return Convert.FromBase64String(url.Substring(url.IndexOf(',') + 1));
        }

        private TwoFactorAuthenticator Authenticator()
        {
            TwoFactorAuthenticator tfa = new TwoFactorAuthenticator();
            int minutes;
            if (int.TryParse(Setting("ClockDriftToleranceMin", "0"), out minutes) && minutes > 0)
                tfa.DefaultClockDriftTolerance = new TimeSpan(0, minutes, 0);
            return tfa;
        }

        /// <summary>
        /// GOOGLEAUTH_AUTHCODE of the user, created on first use when create is set (as the web
        /// controls do); Guid.Empty when there is none.
        /// </summary>
        private static Guid AuthID(ITerminalUserProperty UserProperty, bool create)
        {
            Guid authID;
            if (!Guid.TryParse(Convert.ToString(UserProperty.get_UserProperty("GOOGLEAUTH_AUTHCODE", Guid.Empty)), out authID))
                authID = Guid.Empty;
            if (authID.Equals(Guid.Empty) && create)
            {
                authID = Guid.NewGuid();
                UserProperty.set_UserProperty("GOOGLEAUTH_AUTHCODE", Guid.Empty.ToString("N"), authID);
            }
            return authID;
        }

        private string SecretKey(ITerminalUserProperty UserProperty, Guid UserSetupID, string Username, bool create)
        {
            if (UserProperty == null)
                return null;
            Guid authID = AuthID(UserProperty, create);
            if (authID.Equals(Guid.Empty))
                return null;
            string template = Setting("SecretKeyTemplate", "%AUTHID%");
            return GenerateKey(string.IsNullOrEmpty(template) ? "%AUTHID%" : template, authID, UserSetupID, Username ?? "");
        }

        /// <summary>
        /// The placeholders as the admin panel replaces them.
        /// </summary>
        private static string GenerateKey(string Template, Guid AUTHID, Guid UserSetupID, string Username)
        {
            return Template.Replace("%USERID%", UserSetupID.ToString("N").ToUpper()).Replace("%USERNAME%", Username.ToUpper()).Replace("%AUTHID%", AUTHID.ToString("N").ToUpper());
        }

        public int TokenMinLength(Guid SessionID)
        {
            return 6;
        }

        public int TokenMaxLength(Guid SessionID)
        {
            return 6;
        }

        public string TokenText(Guid SessionID, TokenTexts Text, int LCID)
        {
            bool de = LCID == 1031;
            string text;
            switch (Text)
            {
                case TokenTexts.IdentityName:
                    return "Google Authenticator";
                case TokenTexts.TextTitle:
                case TokenTexts.ContainerTitle:
                    text = de ? "Tokenüberprüfung ist erforderlich:" : "Token validation is required:";
                    break;
                case TokenTexts.TextDescription:
                    text = de ? "Bitte geben Sie den Code aus Ihrer Authenticator-App ein." : "Please enter the code of your authenticator app.";
                    break;
                case TokenTexts.TextLabel:
                case TokenTexts.InputTitle:
                    text = "Code:";
                    break;
                case TokenTexts.InputEmptyText:
                    text = de ? "Bitte geben Sie den Code ein." : "Please enter the code.";
                    break;
                case TokenTexts.InputMinimumLengthText:
                    text = de ? "Der Code ist zu kurz." : "The code is too short.";
                    break;
                case TokenTexts.InputMaximumLengthText:
                    text = de ? "Der Code ist zu lang." : "The code is too long.";
                    break;
                case TokenTexts.QRTitle:
                    text = de ? "QR-Code für die Authenticator-App:" : "QR code for the authenticator app:";
                    break;
                case TokenTexts.QRText:
                    text = de ? "Scannen Sie den QR-Code mit Ihrer Authenticator-App." : "Scan the QR code with your authenticator app.";
                    break;
                case TokenTexts.QRText2:
                    text = "";
                    break;
                default:
                    return "";
            }
            return Setting(Text.ToString() + "_" + LCID.ToString(), text);
        }

        public IdentyWebControl GetWebControl()
        {
            return new WebGoogleAuth(this);
        }

        public IdentyAdminControl GetWebAdminControl()
        {
            return new WebAdminGoogleAuth();
        }
    }
}
