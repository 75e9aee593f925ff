/*
 * Builds an admin panel showing a user's authenticator setup: a checkbox that decides whether the
 * client shows the QR code, the manual entry key, and the QR image. LoadData makes sure the user
 * has a GUID stored under GOOGLEAUTH_AUTHCODE. It then reads settings and the user's WebID and
 * NumberUser into fields through loadsettingsdata, expands the secret-key and account templates
 * from those fields, and asks TwoFactorAuthenticator for the key and image URL. NewData and
 * SaveData both call Save, which writes the checkbox back as GOOGLEAUTH_ShowQR. Both paths do
 * nothing unless TerminalBase, UserProperty and DB are set and UserID is positive.
 */
using TORBELIO.Terminal.IdentyInterface;
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace TORBELIO.Terminal.IdentiyGoogleAuth
{
    public class WebAdminGoogleAuth : IdentyAdminControl
    {


        private IIdentyBase identyBase;
        private ITerminalDBHandler db;
        private ITerminalUserProperty userProperty;
        private int userID;
        /// <summary>
        /// Allowed clock drift in whole minutes. LoadData applies it only when it is above 0, so 0
        /// or a negative value leaves the authenticator's own default tolerance in place.
        /// </summary>
        int clockDriftToleranceMin;





        /// <summary>
        /// Holds the single row with the show-QR checkbox.
        /// </summary>
        HtmlTable _Table;

        /// <summary>
        /// Holds two rows: the manual entry code and the QR image.
        /// </summary>
        HtmlTable _Table2;

        Label LabelShowQRCode;
        Label LabelQRCode;
        Label ManualQRCode;
        Image ImageQRCode;

        CheckBox CheckboxShowQRCode;
        public override IIdentyBase TerminalBase
        {
            get
            {
                return identyBase;
            }
            set
            {
                identyBase = value;
            }
        }
        /// <summary>
        /// Defaults to 1031. This class only stores the value and does not read it.
        /// </summary>
        private int lcid = 1031;
        public override int LCID
        {
            get
            {
                return lcid;
            }
            set
            {
                lcid = value;
            }
        }
        public override ITerminalDBHandler DB
        {
            get
            {
                return db;
            }
            set
            {
                db = value;
            }
        }
        public override ITerminalUserProperty UserProperty
        {
            get
            {
                return userProperty;
            }
            set
            {
                userProperty = value;
            }
        }
        public override int UserID
        {
            get
            {
                return userID;
            }
            set
            {
                userID = value;
            }
        }

        private string _ErrorText = "";
        public override string ErrorText
        {
            get
            {
                return _ErrorText;
            }
        }


        /// <summary>
        /// Stays 170 until loadsettingsdata runs. An unparsable QRCodeHeight or QRCodeWidth setting
        /// then drops it to 150, not back to 170.
        /// </summary>
        int qrsize_height = 170;
        int qrsize_width = 170;

        string issuer = "BSaaS Account Authentication";
        /// <summary>
        /// Templates may contain %USERID%, %USERNAME% and %AUTHID%, which GenerateKey replaces. The
        /// default yields the bare AUTHID.
        /// </summary>
        string accountTitleTemplate = "%AUTHID%";
        string secretKeyTemplate = "%AUTHID%";

        string username = "";
        Guid webid = Guid.Empty;
        bool usehttps = true;
        /// <summary>
        /// Builds the whole control tree once. Every label and image starts with placeholder
        /// content and is filled in later by LoadData.
        /// </summary>
        public WebAdminGoogleAuth()
        {
            _Table = new HtmlTable();


            _Table2 = new HtmlTable();



            HtmlTableRow tr;
            HtmlTableCell tc;

            tr = new HtmlTableRow();
            tc = new HtmlTableCell();
            tc.Align = "right";
            tc.Style.Add("width", "161px");
            tc.Style.Add("white-space", "nowrap");
            LabelShowQRCode = new Label();
            LabelShowQRCode.Style.Add("color", "#5A5655");
            LabelShowQRCode.Style.Add("font-family", "Arial");
            LabelShowQRCode.Text = "QR-Code im Client anzeigen (Automatisch unsichtbar nach erfolgreicher Token-Eingabe):";
            LabelShowQRCode.Style.Add("font-size", "12px");
            tc.Controls.Add(this.LabelShowQRCode);
            tr.Cells.Add(tc);
            tc = new HtmlTableCell();
            tc.VAlign = "top";
            CheckboxShowQRCode = new CheckBox();
            // The checkbox keeps no view state. LoadData sets it from the stored GOOGLEAUTH_ShowQR
            // value, and Save reads its state back.
            CheckboxShowQRCode.EnableViewState = false;
            CheckboxShowQRCode.ID = "checkboxshowqrcode";
            tc.Controls.Add(this.CheckboxShowQRCode);
            tr.Cells.Add(tc);
            _Table.Rows.Add(tr);

            tr = new HtmlTableRow();
            tc = new HtmlTableCell();
            tc.Align = "right";
            tc.Style.Add("width", "161px");
            tc.Style.Add("white-space", "nowrap");
            LabelQRCode = new Label();
            LabelQRCode.Style.Add("color", "#5A5655");
            LabelQRCode.Style.Add("font-family", "Arial");
            LabelQRCode.Text = "Manueller Eingabe Code:";
            LabelQRCode.Style.Add("font-size", "12px");
            tc.Controls.Add(this.LabelQRCode);
            tr.Cells.Add(tc);
            tc = new HtmlTableCell();
            tc.VAlign = "top";


            ManualQRCode = new Label();
            ManualQRCode.Style.Add("color", "#5A5655");
            ManualQRCode.Style.Add("font-family", "Arial");
            ManualQRCode.Text = "-----";
            ManualQRCode.Style.Add("font-size", "12px");
            ManualQRCode.Style.Add("font-weight", "bold");
            tc.Controls.Add(this.ManualQRCode);
            tr.Cells.Add(tc);
            _Table2.Rows.Add(tr);


            tr = new HtmlTableRow();
            tc = new HtmlTableCell();
            tc.Align = "right";
            tc.VAlign = "top";
            tc.Style.Add("width", "161px");
            tc.Style.Add("white-space", "nowrap");
            // Reassigns LabelQRCode to a new label. From here on the field refers to the "QR
            // Code:" label, while the earlier manual-code label stays in _Table2.
            LabelQRCode = new Label();
            LabelQRCode.Style.Add("color", "#5A5655");
            LabelQRCode.Style.Add("font-family", "Arial");
            LabelQRCode.Text = "QR Code:";
            LabelQRCode.Style.Add("font-size", "12px");
            tc.Controls.Add(this.LabelQRCode);
            tr.Cells.Add(tc);
            tc = new HtmlTableCell();
            tc.VAlign = "top";
            ImageQRCode = new Image();
            ImageQRCode.EnableViewState = false;

            tc.Controls.Add(this.ImageQRCode);
            tr.Cells.Add(tc);
            _Table2.Rows.Add(tr);




            // The tables render in this order: checkbox first, then manual code and QR image.
            this.Controls.Add(_Table);
            this.Controls.Add(_Table2);
        }

        /// <summary>
        /// Copies settings into fields, keeping each current value as the fallback argument, then
        /// loads the user's WebID and NumberUser. Nothing happens when TerminalBase is null.
        /// </summary>
        private void loadsettingsdata()
        {
            if (this.TerminalBase != null)
            {
                // Example: a QRCodeWidth of "abc" fails TryParse and gives 150, while "200" gives
                // 200.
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
                // Only text that bool.TryParse accepts, such as "true" or "False", changes
                // usehttps. Anything else resets it to true.
                if (!bool.TryParse(this.TerminalBase.get_Setting("UseHttps", usehttps.ToString()), out usehttps))
                {
                    usehttps = true;
                }




                // An empty Issuer setting falls back to the built-in issuer text, so the issuer
                // passed to GenerateSetupCode is never empty.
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



                // Clears the shared parameter list before adding @ID, so parameters from an
                // earlier command on the same handler are not sent with this one.
                this.DB.Prarameter.Clear();
                this.DB.Prarameter.Add("@ID", this.UserID);
                this.DB.CommandText = "SELECT  WebID, NumberUser FROM TerminalUser WHERE(ID =@ID)";
                this.DB.CommandType = CommandType.Text;
                System.Data.DataTable dt = this.DB.ExecuteReader();
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Column 0 must hold a Guid and column 1 a string, or these casts throw. When
                    // no row matches, webid stays Guid.Empty and username stays "".
                    webid = (Guid)dt.Rows[0][0];
                    username = (string)dt.Rows[0][1];
                }


            }

        }

        /// <summary>
        /// The order matters: the AUTHID must exist and the settings must be loaded before the
        /// templates are expanded, because both keys are built from those fields.
        /// </summary>
        public override bool LoadData()
        {
            if (this.TerminalBase != null && this.userProperty != null && this.UserID > 0 && this.DB != null)
            {
                // Gives a user without a stored authentication GUID a new random one and stores
                // it. That value then stays the same for every later load, and so does the key
                // built from it.
                Guid AUTHID = (Guid)this.userProperty.get_UserProperty("GOOGLEAUTH_AUTHCODE", Guid.Empty);
                if (AUTHID.Equals(Guid.Empty))
                {
                    AUTHID = Guid.NewGuid();
                    this.userProperty.set_UserProperty("GOOGLEAUTH_AUTHCODE", Guid.Empty.ToString("N"), AUTHID);
                }

                this.loadsettingsdata();



                // With the default templates, setupCode and account are both the 32 uppercase hex
                // digits of AUTHID.
                string setupCode = GenerateKey(this.secretKeyTemplate, AUTHID, this.webid, this.username);
                string account = GenerateKey(this.accountTitleTemplate, AUTHID, this.webid, this.username);


                TwoFactorAuthenticator tfa = new TwoFactorAuthenticator();
                if (this.clockDriftToleranceMin > 0)
                    tfa.DefaultClockDriftTolerance = new TimeSpan(0, this.clockDriftToleranceMin, 0);


                // Size and HTTPS come from settings. When setupInfo is null, the "-----"
                // placeholder and an empty image stay in view.
                var setupInfo = tfa.GenerateSetupCode(this.issuer, account,
                                                        setupCode, qrsize_width, qrsize_height, this.usehttps);

                if (setupInfo != null)
                {

                    ManualQRCode.Text = setupInfo.ManualEntryKey;
                    ImageQRCode.ImageUrl = setupInfo.QrCodeSetupImageUrl;

                }
                // A user with no stored GOOGLEAUTH_ShowQR value gets the checkbox ticked, because
                // the read defaults to true.
                if ((bool)this.userProperty.get_UserProperty("GOOGLEAUTH_ShowQR", true))
                {
                    CheckboxShowQRCode.Checked = true;
                }
                else
                {
                    CheckboxShowQRCode.Checked = false;
                }



            }

            // Returns true even when the preconditions fail and nothing was loaded.
            return true;
        }
        public override bool NewData()
        {


            Save();

            return true;
        }
        public override bool SaveData()
        {

            Save();

            return true;
        }
        /// <summary>
        /// Stores the checkbox state under GOOGLEAUTH_ShowQR for the user, with the same
        /// precondition as LoadData.
        /// </summary>
        private void Save()
        {
            if (this.TerminalBase != null &&  this.userProperty != null && this.UserID > 0 && this.DB != null)
            {
                if (this.CheckboxShowQRCode.Checked)
                {
                    this.userProperty.set_UserProperty("GOOGLEAUTH_ShowQR", true, true);
                }
                else
                {
                    this.userProperty.set_UserProperty("GOOGLEAUTH_ShowQR", true, false);
                }

            }



        }

        /// <summary>
        /// Example: template "%USERNAME%-%AUTHID%" with username "max" gives "MAX-" followed by
        /// AUTHID as 32 uppercase hex digits. %USERID% comes from the WebID read in
        /// loadsettingsdata.
        /// </summary>
        private string GenerateKey(string Template, Guid AUTHID, Guid UserSetupID, string Username)
        {
            return Template.Replace("%USERID%", UserSetupID.ToString("N").ToUpper()).Replace("%USERNAME%", Username.ToUpper()).Replace("%AUTHID%", AUTHID.ToString("N").ToUpper());
        }



    }
}
