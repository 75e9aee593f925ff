using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Web.UI;
using System.Web.UI.WebControls;
using OtpNet;
using TORBELIO.Terminal.IdentyInterface;
using Xunit;
using IdentyRetrunvals = TORBELIO.Terminal.IdentyInterface.ITerminalIdenty.IdentyRetrunvals;
using TokenRetrunvals = TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation.TokenRetrunvals;

namespace Identity.Tests
{
    /// <summary>The host side that UserAuth hands to a plug-in: settings, user properties, database.</summary>
    public class Host : IIdentyBase, ITerminalUserProperty, ITerminalDBHandler
    {
        public Dictionary<string, string> Settings = new Dictionary<string, string>();
        public Dictionary<string, object> Properties = new Dictionary<string, object>();

        public string get_Setting(string Key, string DefaultValue) { string v; return Settings.TryGetValue(Key, out v) ? v : DefaultValue; }
        public void set_Setting(string Key, string DefaultValue, string Value) { Settings[Key] = Value; }
        public void NavigateToUrl(string Url) { }
        public object get_UserProperty(string Key, object DefaultValue) { object v; return Properties.TryGetValue(Key, out v) ? v : DefaultValue; }
        public void set_UserProperty(string Key, object DefaultValue, object Value) { Properties[Key] = Value; }

        public string CommandText { get; set; }
        public CommandType CommandType { get; set; }
        public Dictionary<string, object> Prarameter { get; } = new Dictionary<string, object>();
        public int ExecuteNonQuery() { return 0; }
        public object ExecuteScalar() { return null; }
        public bool DBObjectExists(string ObjectName, string ObjectType) { return true; }
        public bool DBFieldExists(string TableName, string FieldName) { return true; }
        public DataTable ExecuteReader()
        {
            DataTable t = new DataTable();
            t.Columns.Add("WebID", typeof(Guid));
            t.Columns.Add("NumberUser", typeof(string));
            t.Rows.Add(Guid.NewGuid(), "user1");
            return t;
        }

        /// <summary>Loads the plug-in DLL from its bytes and creates the type found by the interface name, as UserAuth does.</summary>
        public T Load<T>(string dll, string interfaceName)
        {
            Assembly asm = Assembly.Load(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dll)));
            foreach (Type t in asm.GetTypes())
            {
                if (t.GetInterface(interfaceName, true) != null)
                {
                    T worker = (T)asm.CreateInstance(t.FullName);
                    typeof(T).GetMethod("Init").Invoke(worker, new object[] { this, this });
                    return worker;
                }
            }
            throw new TypeLoadException(interfaceName);
        }
    }

    /// <summary>Debian's freeradius on loopback with the test configuration in ./freeradius.</summary>
    public class FreeRadius : IDisposable
    {
        public readonly int Port;
        private readonly Process _process;
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "freeradius-" + Guid.NewGuid().ToString("N"));

        public FreeRadius()
        {
            Directory.CreateDirectory(_dir);
            foreach (string f in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "freeradius")))
                File.Copy(f, Path.Combine(_dir, Path.GetFileName(f)));
            using (UdpClient u = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
                Port = ((IPEndPoint)u.Client.LocalEndPoint).Port;
            ProcessStartInfo psi = new ProcessStartInfo("freeradius", "-X -d " + _dir) { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables["RADIUS_PORT"] = Port.ToString();
            _process = Process.Start(psi);
            string line;
            while ((line = _process.StandardOutput.ReadLine()) != null && !line.Contains("Ready to process requests")) { }
            Task.Run(() => _process.StandardOutput.ReadToEnd());
        }

        public void Dispose()
        {
            _process.Kill();
            _process.WaitForExit();
            Directory.Delete(_dir, true);
        }
    }

    public class RadiusTests : IClassFixture<FreeRadius>
    {
        private readonly Host _host = new Host();

        public RadiusTests(FreeRadius radius)
        {
            _host.Settings["RadiusServer"] = "127.0.0.1";
            _host.Settings["RadiusServerPort"] = radius.Port.ToString();
            _host.Settings["RadiusServerSecret"] = "testing123";
            _host.Settings["RadiusServerNasIP"] = "127.0.0.1";
            _host.Settings["RadiusServerReceiveTimeout"] = "3000";
            _host.Settings["RadiusServerAttributeFile"] = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RadiusServerAttributes.ini");
            _host.Settings["LogPath"] = Path.GetTempPath();
        }

        private ITerminalIdenty Validator()
        {
            return _host.Load<ITerminalIdenty>("TORBELIO.Terminal.IdentityRadius.dll", "TORBELIO.Terminal.IdentyInterface.ITerminalIdenty");
        }

        [Fact]
        public void UserAcceptedWithKeywordInAnyCase()
        {
            _host.Settings["RadiusServerUserField"] = "%username%";
            Assert.Equal(IdentyRetrunvals.ResultSuccessful, Validator().ValidateUser(_host, "accept", "acceptpw", ""));
            Assert.StartsWith("XENC_", _host.Settings["RadiusServerSecret"]);
        }

        [Fact]
        public void UserRejected()
        {
            Assert.Equal(IdentyRetrunvals.ResultFail, Validator().ValidateUser(_host, "accept", "wrong", ""));
        }

        [Fact]
        public void LongNonAsciiPasswordHiddenRight()
        {
            Assert.Equal(IdentyRetrunvals.ResultSuccessful, Validator().ValidateUser(_host, "longpw", "ein längeres Passwort über 16 Bytes", ""));
        }

        [Fact]
        public void ChallengeAnsweredWithToken()
        {
            ITerminalTokenValidation token = _host.Load<ITerminalTokenValidation>("TORBELIO.Terminal.IdentityRadius.dll", "TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation");
            Assert.Equal(TokenRetrunvals.ResultSuccessful, token.ValidateToken(Guid.NewGuid(), _host, Guid.Empty, "challenge", "challengepw", "123456", ""));
            Assert.Equal(TokenRetrunvals.ResultFail, token.ValidateToken(Guid.NewGuid(), _host, Guid.Empty, "challenge", "challengepw", "654321", ""));
        }
    }

    public class GoogleAuthTests
    {
        private readonly Host _host = new Host();
        private readonly Guid _session = Guid.NewGuid();
        private readonly ITerminalTokenValidation _token;

        public GoogleAuthTests()
        {
            _token = _host.Load<ITerminalTokenValidation>("TORBELIO.Terminal.IdentiyGoogleAuth.dll", "TORBELIO.Terminal.IdentyInterface.ITerminalTokenValidation");
        }

        private static IEnumerable<Control> All(Control c)
        {
            yield return c;
            foreach (Control child in c.Controls)
                foreach (Control d in All(child))
                    yield return d;
        }

        private static string Render(Control c)
        {
            StringWriter s = new StringWriter();
            c.RenderControl(new HtmlTextWriter(s));
            return s.ToString();
        }

        /// <summary>The login step as the login page sets it up, loaded.</summary>
        private IdentyWebControl LoginStep()
        {
            Assert.True(_token.GenerateToken(_session, _host, Guid.Empty, "user1", "", ""));
            IdentyWebControl web = _token.GetWebControl();
            web.LCID = 1033;
            web.TerminalBase = _host;
            web.UserID = 1;
            web.UserProperty = _host;
            web.DB = _host;
            web.SessionID = _session;
            web.ProcessLogonTokenHandler = (s, t) => _token.ValidateToken(_session, _host, Guid.Empty, "user1", "", t, "") == TokenRetrunvals.ResultSuccessful;
            typeof(Control).GetMethod("OnLoad", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(web, new object[] { EventArgs.Empty });
            return web;
        }

        private string Check(IdentyWebControl web, string code)
        {
            foreach (Control c in All(web))
                if (c is TextBox) ((TextBox)c).Text = code;
            Button check = (Button)new List<Control>(All(web)).Find(c => c is Button && ((Button)c).Text == "Check Token");
            typeof(Button).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(check, new object[] { EventArgs.Empty });
            return Render(web);
        }

        private string Code(int offset)
        {
            string secret = ((Guid)_host.Properties["GOOGLEAUTH_AUTHCODE"]).ToString("N").ToUpper();
            return ((int.Parse(new Totp(Encoding.UTF8.GetBytes(secret)).ComputeTotp()) + offset) % 1000000).ToString("D6");
        }

        [Fact]
        public void LoginStepShowsQrCodeToNewUser()
        {
            string html = Render(LoginStep());
            Assert.True(_host.Properties.ContainsKey("GOOGLEAUTH_AUTHCODE"));
            Assert.Contains("src=\"data:image/png;base64,iVBOR", html);
        }

        [Fact]
        public void LoginStepTakesRightCodeAndRefusesWrongOne()
        {
            IdentyWebControl web = LoginStep();
            Assert.Contains("Sorry, the token is wrong", Check(web, Code(500000)));
            Assert.DoesNotContain("Sorry, the token is wrong", Check(web, Code(0)));
            Assert.Equal(false, _host.Properties["GOOGLEAUTH_ShowQR"]);
        }

        [Fact]
        public void AdminPanelShowsKeyAndSaves()
        {
            IdentyAdminControl admin = _token.GetWebAdminControl();
            admin.TerminalBase = _host;
            admin.UserProperty = _host;
            admin.UserID = 1;
            admin.DB = _host;
            Assert.True(admin.LoadData());
            string key = Base32Encoding.ToString(Encoding.UTF8.GetBytes(((Guid)_host.Properties["GOOGLEAUTH_AUTHCODE"]).ToString("N").ToUpper())).TrimEnd('=');
            string html = Render(admin);
            Assert.Contains(key, html);
            Assert.Contains("data:image/png;base64,", html);
            Assert.Equal(TokenRetrunvals.ResultSuccessful, _token.ValidateToken(_session, _host, Guid.Empty, "user1", "", new Totp(Base32Encoding.ToBytes(key)).ComputeTotp(), ""));

            foreach (Control c in All(admin))
                if (c is CheckBox) ((CheckBox)c).Checked = false;
            _host.Properties["GOOGLEAUTH_ShowQR"] = true;
            Assert.True(admin.SaveData());
            Assert.Equal(false, _host.Properties["GOOGLEAUTH_ShowQR"]);
        }
    }
}
