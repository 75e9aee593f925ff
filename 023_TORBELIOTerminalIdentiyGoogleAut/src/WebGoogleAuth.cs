/*
 * Renders the user-facing second-factor step: a token input with check and cancel buttons, an
 * optional QR code with help text, and a client script that flags an empty input. The constructor
 * builds the control tree and wires the button handlers. The Load handler runs only when the token
 * validator is a GoogleAuthToken and UserProperty is set. It reads settings into fields, fills
 * titles and texts from the validator for the current session and LCID, embeds the QR PNG and
 * emits the script. CheckToken_Click checks the typed token against the configured length limits,
 * then passes it to ProcessLogonTokenHandler and shows a localized message when any step fails.
 */
using TORBELIO.Terminal.IdentyInterface;
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace TORBELIO.Terminal.IdentiyGoogleAuth
{
    public class WebGoogleAuth : IdentyWebControl
    {
        private IIdentyBase identyBase;

        /// <summary>
        /// Keys for the two button captions that GetTextByKey resolves locally without asking the
        /// validator.
        /// </summary>
        enum TextKeys
        {
            ButtonCheck,
            ButtonCancel
        }

        /// <summary>
        /// The outer div that holds the title, the input area, the QR area and the script block.
        /// </summary>
        WebControl Container;
        WebControl ContainerInput;
        WebControl ContainerQR;
        WebControl ContainerQRHelp;
        /// <summary>
        /// Error area whose CSS class switches between "req" and "reqTrue". Both the server handler
        /// and the client script change it.
        /// </summary>
        WebControl ContainerError;
        WebControl ContainerQRImage;

        TextBox GAthTxtToken;

        Button GAthCheckToken;
        Button GAthCancelToken;


        WebControl GAthLabelContainer;
        WebControl GAthLabelQRContainer;
        Label GAthLabeltitle;
        LiteralControl GAthTxtCtrlErrorToken;
        LiteralControl GAthTitleTop;
        LiteralControl ContainerQRHelpHtml;
        Label GAthLabelQRCode;
        LiteralControl GAthscriptblock;
        int clockDriftToleranceMin;


        /// <summary>
        /// A bare img element. Its src is set in the Load handler to a base64 PNG data URI.
        /// </summary>
        WebControl GAthImageQRCode;

        public override string ErrorText
        {
            get
            {
                return _ErrorText;
            }
        }
        /// <summary>
        /// Defaults for the token length check. loadsettingsdata can override them through
        /// MinTokenLength and MaxTokenLength, and an unparsable value resets them to 1 and 16.
        /// </summary>
        int maxtokenlength = 16;
        int mintokenlength = 1;
        private string _ErrorText = "";

        int qrsize_height = 170;
        int qrsize_width = 170;

        string issuer = "BSaaS Account Authentication";
        string accountTitleTemplate = "%AUTHID%";
        string secretKeyTemplate = "%AUTHID%";

        string username = "";
        Guid webid = Guid.Empty;
        bool usehttps = true;

        /// <summary>
        /// Button captions are resolved here from LCID. Texts that depend on the validator wait for
        /// the Load handler, where the session and settings are available.
        /// </summary>
        public WebGoogleAuth(ITerminalTokenValidation terminalToken)
            : base(terminalToken)
        {
            this.Load += new EventHandler(WebGoogleAuth_Load);

            Container = new WebControl(System.Web.UI.HtmlTextWriterTag.Div);
            Container.ID = "googletoken";
            Container.CssClass = "links";

            GAthTitleTop = new LiteralControl();
            this.Container.Controls.Add(GAthTitleTop);


            ContainerInput = new WebControl(HtmlTextWriterTag.Div);
            ContainerInput.ID = "googletokeninput";
            ContainerInput.CssClass = "links";

            GAthLabelContainer = new WebControl(HtmlTextWriterTag.Label);
            this.GAthLabeltitle = new Label();
            GAthLabelContainer.Controls.Add(GAthLabeltitle);

            this.ContainerInput.Controls.Add(GAthLabelContainer);
            this.GAthTxtToken = new TextBox();
            this.GAthTxtToken.ID = "googletxtToken";
            // This limit of 50 is temporary. The Load handler replaces it with maxtokenlength once
            // settings are read.
            this.GAthTxtToken.MaxLength = 50;
            this.GAthTxtToken.TabIndex = 3;
            this.GAthTxtToken.AutoCompleteType = AutoCompleteType.None;


            this.ContainerInput.Controls.Add(GAthTxtToken);


            this.ContainerError = new WebControl(HtmlTextWriterTag.Div);
            ContainerError.ID = "googletokenerror";
            ContainerError.CssClass = "req";
            this.GAthTxtCtrlErrorToken = new LiteralControl();
            this.ContainerError.Controls.Add(GAthTxtCtrlErrorToken);


            this.ContainerInput.Controls.Add(ContainerError);

            this.GAthCheckToken = new Button();
            this.GAthCheckToken.Text = this.GetTextByKey(TextKeys.ButtonCheck);
            this.GAthCheckToken.Click += new EventHandler(this.CheckToken_Click);
            // Floats the input block left so the QR block, which also floats left, can sit beside
            // it.
            ContainerInput.Style.Add("float", "left");
            this.ContainerInput.Controls.Add(GAthCheckToken);


            this.GAthCancelToken = new Button();
            this.GAthCancelToken.Text = this.GetTextByKey(TextKeys.ButtonCancel);
            this.GAthCancelToken.Click += new EventHandler(this.CancelToken_Click);
            this.GAthCancelToken.CssClass = "inputalter";
            this.ContainerInput.Controls.Add(GAthCancelToken);

            this.Container.Controls.Add(ContainerInput);


            this.ContainerQR = new WebControl(HtmlTextWriterTag.Div);
            this.ContainerQR.ID = "googletokenqr";
            this.ContainerQR.Style.Add("float", "left");

            GAthLabelQRContainer = new WebControl(HtmlTextWriterTag.Label);
            this.GAthLabelQRCode = new Label();
            this.GAthLabelQRCode.Style.Add("padding-left", "20px");
            GAthLabelQRContainer.Controls.Add(GAthLabelQRCode);
            this.ContainerQR.Controls.Add(this.GAthLabelQRContainer);

            ContainerQRImage = new WebControl(HtmlTextWriterTag.Div);
            GAthImageQRCode = new WebControl(System.Web.UI.HtmlTextWriterTag.Img);
            GAthImageQRCode.ID = "googleqr";
            GAthImageQRCode.Style.Add("padding-left", "20px");
            ContainerQRImage.Controls.Add(GAthImageQRCode);
            this.ContainerQR.Controls.Add(ContainerQRImage);

            ContainerQRHelp = new WebControl(HtmlTextWriterTag.Div);
            ContainerQRHelp.ID = "googletokenqrhelp";
            ContainerQRHelp.Style.Add("width", "280px");
            ContainerQRHelp.Style.Add("margin-left", "20px");
            ContainerQRHelpHtml = new LiteralControl();
            ContainerQRHelp.Controls.Add(this.ContainerQRHelpHtml);

            this.ContainerQR.Controls.Add(this.ContainerQRHelp);

            this.Container.Controls.Add(ContainerQR);

            // Holds the script text built by GenerateScriptBlock. It renders last inside the
            // container, after the input it refers to.
            GAthscriptblock = new LiteralControl();
            this.Container.Controls.Add(GAthscriptblock);

            this.Controls.Add(Container);




        }

        /// <summary>
        /// Runs on every page load. When the validator is not a GoogleAuthToken or UserProperty is
        /// null, the controls keep their empty constructor content.
        /// </summary>
        void WebGoogleAuth_Load(object sender, EventArgs e)
        {

            if (this.Tokenvalidation != null && this.Tokenvalidation is GoogleAuthToken && this.UserProperty != null)
            {
                // Settings must be loaded before MaxLength and the image width are set below,
                // because both read fields that this call updates.
                loadsettingsdata();
                GoogleAuthToken tebase = this.Tokenvalidation as GoogleAuthToken;




                this.GAthTitleTop.Text = this.Tokenvalidation.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.ContainerTitle, this.LCID);
                this.GAthLabeltitle.Text = this.Tokenvalidation.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.InputTitle, this.LCID);

                this.GAthTxtToken.MaxLength = this.maxtokenlength;


                // Gives a user without a stored authentication GUID a new random one, the same way
                // the admin panel does. The GUID itself is not used further in this method.
                Guid AUTHID = (Guid)this.UserProperty.get_UserProperty("GOOGLEAUTH_AUTHCODE", Guid.Empty);
                if (AUTHID.Equals(Guid.Empty))
                {
                    AUTHID = Guid.NewGuid();
                    this.UserProperty.set_UserProperty("GOOGLEAUTH_AUTHCODE", Guid.Empty.ToString("N"), AUTHID);
                }



                // Without a stored GOOGLEAUTH_ShowQR value the QR is shown, because the read
                // defaults to true. When the value is false, the QR label and image get no
                // content.
                if ((bool)this.UserProperty.get_UserProperty("GOOGLEAUTH_ShowQR", true))
                {
                    this.GAthLabelQRCode.Text = this.Tokenvalidation.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.QRTitle, this.LCID);
                    GAthImageQRCode.Attributes.Add("src", "data:image/png;base64," + Convert.ToBase64String(tebase.TokenQRPng(this.SessionID)));




                }
                // QRText2 is used as ready HTML. Only the QRText fallback is wrapped in a span.
                // When both are empty, the help box is hidden.
                string html = this.Tokenvalidation.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.QRText2, this.LCID);
                if (string.IsNullOrEmpty(html))
                {
                    html = this.Tokenvalidation.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.QRText, this.LCID);

                    if (!string.IsNullOrEmpty(html))
                        html = "<span>" + html + "</span>";


                }
                if (string.IsNullOrEmpty(html))
                {

                    this.ContainerQRHelp.Visible = false;
                }
                else
                {
                    this.ContainerQRHelp.Visible = true;
                    this.ContainerQRHelpHtml.Text = html;

                }

                // Example: a width setting of 170 caps the image at 280px. A setting that could
                // not be parsed gives 150 and caps it at 260px.
                GAthImageQRCode.Style.Add("max-width", (qrsize_width + 110).ToString() + "px");


                GenerateScriptBlock(tebase);
            }
        }

        /// <summary>
        /// Builds client-side script that shows the empty-input message while typing. It relies on
        /// jQuery being present on the page. The message text is put inside a single-quoted JS
        /// string, escaped.
        /// </summary>
        private void GenerateScriptBlock(GoogleAuthToken GoogleAuthTokenbase)
        {

            StringBuilder scr = new StringBuilder(889);
            scr.AppendLine(@"<script type=""text/javascript"">");

            scr.AppendLine("            function gtokentextchanged() {");
            scr.AppendLine("            var boxval = this.value;");
            scr.AppendLine("            var errel =  document.getElementById(\"" + ContainerError.ClientID + "\");");
            scr.AppendLine("            if (boxval.length == 0) {");
            scr.AppendLine("               errel.innerText = '" + HttpUtility.JavaScriptStringEncode(GoogleAuthTokenbase.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.InputEmptyText, this.LCID)) + " ';");
            scr.AppendLine("               errel.className = 'reqTrue';");
            scr.AppendLine("            } else {");
            scr.AppendLine("               errel.className = 'req';");
            scr.AppendLine("            }");
            scr.AppendLine("        }");

            scr.AppendLine("        $(function () {");
            // Binds the same check to blur, keyup and change once the DOM is ready.
            scr.AppendLine("        $('#" + GAthTxtToken.ClientID + "').blur(gtokentextchanged).keyup(gtokentextchanged).change(gtokentextchanged);");
            scr.AppendLine("        });");

            scr.AppendLine("</script>");

            GAthscriptblock.Text = scr.ToString();
        }

        /// <summary>
        /// Validation runs in order: empty, then too short, then too long. Each check stops at its
        /// first failure, shows the validator's text and switches the error area to "reqTrue". The
        /// error state is reset at the start, so an earlier message does not carry over to a new
        /// attempt.
        /// </summary>
        private void CheckToken_Click(object sender, EventArgs e)
        {
            if (this.Tokenvalidation != null && this.Tokenvalidation is GoogleAuthToken)
            {
                this.GAthTxtCtrlErrorToken.Text = "";
                ContainerError.CssClass = "req";
                GoogleAuthToken tebase = this.Tokenvalidation as GoogleAuthToken;

                string token = this.GAthTxtToken.Text;

                if (string.IsNullOrEmpty(token))
                {
                    this.GAthTxtCtrlErrorToken.Text = tebase.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.InputEmptyText, this.LCID);
                    ContainerError.CssClass = "reqTrue";
                    return;
                }
                // A token longer than maxtokenlength can only arrive when the input's MaxLength is
                // bypassed, because the Load handler sets MaxLength to the same limit.
                if (token.Length < this.mintokenlength)
                {

                    this.GAthTxtCtrlErrorToken.Text = tebase.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.InputMinimumLengthText, this.LCID);
                    ContainerError.CssClass = "reqTrue";
                    return;

                }
                if (token.Length > this.maxtokenlength)
                {

                    this.GAthTxtCtrlErrorToken.Text = tebase.TokenText(this.SessionID, ITerminalTokenValidation.TokenTexts.InputMaximumLengthText, this.LCID);
                    ContainerError.CssClass = "reqTrue";
                    return;

                }

                // The input box is cleared before the token is passed on, so a rejected token does
                // not stay in the field. When no handler is set, a valid token is accepted
                // silently with no message.
                if (this.ProcessLogonTokenHandler != null)
                {
                    this.GAthTxtToken.Text = "";

                    if (!this.ProcessLogonTokenHandler(this, token))
                    {
                        // Locale 1031 gets the German rejection message, and every other LCID gets
                        // the English one.
                        if (this.LCID == 1031)
                        {
                            this.GAthTxtCtrlErrorToken.Text = "Das Token ist leider falsch";
                        }
                        else
                        {
                            this.GAthTxtCtrlErrorToken.Text = "Sorry, the token is wrong";
                        }
                        ContainerError.CssClass = "reqTrue";
                        return;
                    }
                }






            }

        }


        private void CancelToken_Click(object sender, EventArgs e)
        {

            // Cancel ends the attempt by moving to the logoff page, without touching the token.
            this.TerminalBase.NavigateToUrl("~/logoff.aspx");
        }




        /// <summary>
        /// HTML-encodes the caption so it can go into markup as is.
        /// </summary>
        private string GetHtmlTextByKey(TextKeys key)
        {
            return HttpUtility.HtmlEncode(GetTextByKey(key));
        }

        /// <summary>
        /// Locale 1031 gets German captions and any other LCID gets English. An English key with no
        /// case falls out of the switch and returns "No Text".
        /// </summary>
        private string GetTextByKey(TextKeys key)
        {

            if (this.LCID == 1031)
            {
                switch (key)
                {
                    case TextKeys.ButtonCheck:
                        return "Token prüfen";

                    case TextKeys.ButtonCancel:
                        return "Abbrechen";

                    default:
                        return "Kein Text";

                }

            }
            else
            {


                switch (key)
                {
                    case TextKeys.ButtonCheck:
                        return "Check Token";

                    case TextKeys.ButtonCancel:
                        return "Cancel";

                }
            }

            return "No Text";

        }

        /// <summary>
        /// Works the same as the admin panel's loader, but also reads MinTokenLength and
        /// MaxTokenLength. Each setting passes its current value as the fallback and resets to a
        /// fixed default when it cannot be parsed.
        /// </summary>
        private void loadsettingsdata()
        {
            if (this.TerminalBase != null)
            {
                if (!int.TryParse(this.TerminalBase.get_Setting("QRCodeWidth", qrsize_width.ToString()), out qrsize_width))
                {
                    qrsize_width = 150;

                }
                if (!int.TryParse(this.TerminalBase.get_Setting("QRCodeHeight", qrsize_height.ToString()), out qrsize_height))
                {
                    qrsize_height = 150;
                }






                if (!int.TryParse(this.TerminalBase.get_Setting("ClockDriftToleranceMin", clockDriftToleranceMin.ToString()), out clockDriftToleranceMin))
                {
                    clockDriftToleranceMin = 0;
                }
                if (!bool.TryParse(this.TerminalBase.get_Setting("UseHttps", usehttps.ToString()), out usehttps))
                {
                    usehttps = true;
                }


                if (!int.TryParse(this.TerminalBase.get_Setting("MinTokenLength", mintokenlength.ToString()), out mintokenlength))
                {
                    mintokenlength = 1;
                }
                if (!int.TryParse(this.TerminalBase.get_Setting("MaxTokenLength", maxtokenlength.ToString()), out maxtokenlength))
                {
                    maxtokenlength = 16;
                }


                this.issuer = this.TerminalBase.get_Setting("Issuer", issuer);
                if (string.IsNullOrEmpty(issuer))
                {
                    issuer = "BSaaS Account Authentication";
                }

                this.accountTitleTemplate = this.TerminalBase.get_Setting("AccountTitleTemplate", accountTitleTemplate);
                if (string.IsNullOrEmpty(accountTitleTemplate))
                {
                    accountTitleTemplate = "%AUTHID%";
                }
                this.secretKeyTemplate = this.TerminalBase.get_Setting("SecretKeyTemplate", secretKeyTemplate);
                if (string.IsNullOrEmpty(secretKeyTemplate))
                {
                    secretKeyTemplate = "%AUTHID%";
                }



                // Clears the parameter list before adding @ID, so parameters from an earlier
                // command are not sent with this one. When no row matches, webid and username keep
                // their defaults.
                this.DB.Prarameter.Clear();
                this.DB.Prarameter.Add("@ID", this.UserID);
                this.DB.CommandText = "SELECT  WebID, NumberUser FROM TerminalUser WHERE(ID =@ID)";
                this.DB.CommandType = CommandType.Text;
                System.Data.DataTable dt = this.DB.ExecuteReader();
                if (dt != null && dt.Rows.Count > 0)
                {
                    webid = (Guid)dt.Rows[0][0];
                    username = (string)dt.Rows[0][1];
                }


            }

        }

        /// <summary>
        /// Returns true without loading anything. This control fills itself in its Load handler
        /// instead.
        /// </summary>
        public override bool LoadData()
        {
            return true;
        }
        /// <summary>
        /// Returns true without storing anything, because this control keeps no persistent input.
        /// </summary>
        public override bool SaveData()
        {
            return true;
        }
        private void Save()
        {

        }
    }



}
