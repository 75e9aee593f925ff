/*
 * Offers RADIUS token validation by wrapping a RadiusBase that Init creates with the same
 * settings, so Init must run before ValidateToken. ValidateToken sends user name and password and,
 * on an Access-Challenge, by default the token as the answer. It picks the retry path the same way
 * RadiusBase.ValidateUser does and maps the result onto TokenRetrunvals. TokenText returns German
 * defaults for LCID 1031 and English otherwise, each replaceable by a setting. Token generation,
 * QR images and web controls return fixed values.
 */
using System;
using System.IO;
using System.Diagnostics;

using TORBELIO.Terminal.IdentyInterface;
using IdentyRetrunvals = TORBELIO.Terminal.IdentyInterface.ITerminalIdenty.IdentyRetrunvals;
using TokenTexts = TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation.TokenTexts;
using TokenRetrunvals = TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation.TokenRetrunvals;

namespace TORBELIO.Terminal.IdentityRadius
{
    /// <summary>
    /// Radius Token
    /// </summary>
    public class RadiusToken : ITerminalTokenValidation
    {
        #region Membervariablen
        /// <summary>
        /// _Base performs the validation; _base is the settings source for texts.
        /// </summary>
        private RadiusBase _Base;
        private IIdentyBase _base;
        #endregion Membervariablen

        #region Implementierung von ITerminal -> ITerminalIdenty
        /// <summary>
        /// Init the Terminal funktions
        /// </summary>
        /// <param name="Ibase">IIdenty Base obj</param>
        /// <param name="DB">The database handler</param>
        /// <returns>returns true if the init are succesful</returns>
        public bool Init(IIdentyBase Ibase, ITerminalDBHandler DB)
        {
            return _int(Ibase, DB);
        }
        #endregion Implementierung von ITerminal -> ITerminalIdenty

        /// <summary>
        /// Reports false only if an exception escapes; the return value of RadiusBase.Init is not
        /// consulted.
        /// </summary>
        private bool _int(IIdentyBase Ibase, ITerminalDBHandler DB)
        {
            // Set first so a failure during setup can still be logged to the temp folder.
            _LogPath = Path.GetTempPath();
            try
            {
                _base = Ibase;
                _Base = new RadiusBase();
                _Base.Init(Ibase, DB);
               

            }
            catch (Exception ex)
            {
                LogError(ex.ToString());
                return false;
            }

            return true;
        }

        #region System-Methoden
        /// <summary>
        /// Write Error log into the syslog
        /// </summary>
        /// <param name="ErrorText">Error Text</param>
        private void LogError(string ErrorText)
        {
            try
            {
                string msg = string.Format("[{0}] {1}", DateTime.Now, ErrorText);
                Trace.WriteLine(msg);
                System.IO.File.AppendAllText(System.IO.Path.Combine(_LogPath, "TORBELIO.Terminal.IdentityRadius.Token.log"), msg + "\n");
            }
            catch (Exception)
            {

            }
        }
        #endregion System-Methoden


        #region ITerminalTokenValidation Member

        /// <summary>
        /// Does no work and always reports success; the token is checked only in ValidateToken.
        /// </summary>
        public bool GenerateToken(Guid SessionID, ITerminalUserProperty UserProperty, Guid UserSetupID, string Username, string Password, string UserData)
        {
            return true;
        }

        /// <summary>
        /// Each text has a built-in German (LCID 1031) or English default, which a setting named
        /// after the text and LCID replaces, for example TextDenied_1031. The length cases return
        /// an empty string, and unknown values return Key Wrong.
        /// </summary>
        public string TokenText(Guid SessionID, TokenTexts Text, int LCID)
        {
            string _temp = "";
            switch (Text)
            {

                case TokenTexts.IdentityName:
                    return "Radius Token Validation";
                case TokenTexts.TextDenied:
                    _temp = LCID == 1031 ? "Token ist nicht zulässig" : "Token not allowed";
                    // Before Init, _base is null and the built-in text is returned.
                    if (_base != null)
                    {

                        return _base.get_Setting("TextDenied_" + LCID.ToString(), _temp);
                    }
                    return _temp;
                case TokenTexts.TextDescription:
                    _temp = LCID == 1031 ? "Bitte geben Sie das Token ein. Dieses erhalten Sie nach den bekannten Verfahren." : "Please enter the token. You can get this by the known method.";
                    if (_base != null)
                    {
                        return _base.get_Setting("TextDescription_" + LCID.ToString(), _temp);
                    }
                    return _temp;
                case TokenTexts.TextIntput:                    
                    _temp = LCID == 1031 ? "Bitte geben Sie das Token ein." : "Please enter the token.";
                    if (_base != null)
                    {
                        return _base.get_Setting("TextIntput_" + LCID.ToString(), _temp);
                    }
                    return _temp;
                case TokenTexts.TextLabel:
                    _temp = LCID == 1031 ? "Token:" : "Token:";
                    if (_base != null)
                    {
                        return _base.get_Setting("TextLabel_" + LCID.ToString(), _temp);
                    }
                    return _temp;
                case TokenTexts.TextTitle:
                    _temp = LCID == 1031 ? "Tokenüberprüfung ist erforderlich:" : "Token validation is required:";
                    if (_base != null)
                    {
                        return _base.get_Setting("TextTitle_" + LCID.ToString(), _temp);
                    }
                    return _temp;
                // Shares the empty string with TokenMaxLength; the numeric limits come from the
                // TokenMinLength and TokenMaxLength methods.
                case TokenTexts.TokenMinLength:

                case TokenTexts.TokenMaxLength:
                    return "";
                default:
                    return "Key Wrong";
            }
        }

        public TokenRetrunvals ValidateToken(Guid SessionID, ITerminalUserProperty UserProperty, Guid UserSetupID, string Username, string Password, string Token, string UserData)
        {
            IdentyRetrunvals _res = IdentyRetrunvals.ResultError;
            // The same session ID is used for every attempt, so %SESSIONID% stays stable across
            // retries, and the token feeds %TOKEN% in the challenge request.
            if(_Base.retryauth > 0)
                _res = _Base.InternalRetryValidateUser(UserProperty, Username, Password, UserData, SessionID, Token);
            else
                _res = _Base.InternalValidateUser(UserProperty, Username, Password, UserData, SessionID, Token);


            // NotSupported and any other value have no token counterpart and map to ResultError.
            switch (_res)
            {
                case IdentyRetrunvals.ResultError:
                    return TokenRetrunvals.ResultError;
                case IdentyRetrunvals.ResultSuccessful:
                    return TokenRetrunvals.ResultSuccessful;
                case IdentyRetrunvals.ResultToken:
                    return TokenRetrunvals.ResultToken;
                case IdentyRetrunvals.ResultFail:
                    return TokenRetrunvals.ResultFail;
                default:
                    return TokenRetrunvals.ResultError;
            }
        }

        public Guid ID
        {
            // A new Guid object is built on each read, but the value is constant.
            get { return new Guid("EDB6C38E-52F1-4C80-B6EF-B883E1EEB63F"); }
        }
        #endregion

        public byte[] TokenQRPng(Guid SessionID)
        {            
            return new byte[0];
        }

        /// <summary>
        /// Together with TokenMaxLength, this accepts tokens of 1 to 16 characters.
        /// </summary>
        public int TokenMinLength(Guid SessionID)
        {                         
            return 1;
        }

        public int TokenMaxLength(Guid SessionID)
        {            
            return 16;
        }




        #region Membervariablen

        private string _LogPath = "";

        private string[] valkeys = new string[] {"%COMPUTERNAME%", "%SESSIONID%", "%NASIP%",
        "%DOMAIN%", "%TOKEN%", "%USERDATA%", "%USERNAME%", "%USERNAMEREQUEST%", "%PASSWORD%", "%CLIENTIP%"
        };
        #endregion


        public IdentyAdminControl GetWebAdminControl()
        {
            return null;
        }

        public IdentyWebControl GetWebControl()
        {
            return null;
        }

    }
}
