// Stand-in for the connection settings of the native RDP core (TORBELIO.RDPNET.Core):
// the settings that 020's RdpClient and 002's ServiceItem set. RDP.cs reads the host,
// port and desktop size.
using System.Drawing.Imaging;

namespace TORBELIO.RDPNET.Core.Settings {
    public class CoreSettings {
        public string ServerAdress { get; set; } = "";
        public int ServerPort { get; set; } = 3389;
        public string Username { get; set; } = "";
        public string Domain { get; set; } = "";
        public string Password { get; set; } = "";
        public string Shell { get; set; } = "";
        public string WorkingDir { get; set; } = "";
        public int DesktopWidth { get; set; } = 1024;
        public int DesktopHeight { get; set; } = 768;
        public int DesktopDeep { get; set; } = 16;
        public PixelFormat DesktopDeepPixelFormat { get; set; } = PixelFormat.Format16bppRgb565;
        public int KeyboardLayout { get; set; } = 1033;
        public bool AutoReconnect { get; set; }
        public bool consoleSession { get; set; }
        public int PerformanceFlags { get; set; }
    }
}
