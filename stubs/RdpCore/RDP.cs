// Stand-in for the RDP class of the native RDP core (TORBELIO.RDPNET.Core, native library
// "pcsagrdp") and for the remote desktop host behind it, neither of which can be had here.
// Connect really opens a TCP connection to the host and port in the settings and reports the
// connect states; the first poll reports the logged-in desktop and paints a plain desktop of
// the size asked (a background rectangle and a taskbar bitmap) into the update interfaces;
// input events are written to the host connection as text lines ("mouse <flags> <x> <y>",
// "key <flags> <code>", "unicode <flags> <code>", "logoff"); a host that closes the
// connection is reported as disconnected.
using System;
using System.IO;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using TORBELIO.RDPNET.Core.Settings;

namespace TORBELIO.RDPNET.Core {
    public unsafe class RDP {
        private IUpdate _update;
        private IPrimaryUpdate _primaryUpdate;
        private CoreSettings _settings;
        private TcpClient _host;
        private StreamWriter _hostWriter;
        private bool _connected;
        private bool _desktopPainted;
        private readonly object _sync = new object();

        public void SetUpdateInterface(IUpdate update) {
            _update = update;
        }

        public void SetPrimaryUpdateInterface(IPrimaryUpdate primaryUpdate) {
            _primaryUpdate = primaryUpdate;
        }

        public bool Connect(CoreSettings settings) {
            _settings = settings;
            try {
                _host = new TcpClient(settings.ServerAdress, settings.ServerPort);
            }
            catch (SocketException) {
                ReportState(VeldatecConnectstates.tsrdp_Disconnected, VeldatecConnectreasons.tsrdp_Connect_failed);
                return false;
            }
            _hostWriter = new StreamWriter(_host.GetStream()) { AutoFlush = true, NewLine = "\n" };
            _connected = true;
            _desktopPainted = false;
            ReportState(VeldatecConnectstates.tsrdp_Connected, VeldatecConnectreasons.tsrdp_None);
            return true;
        }

        public bool Disconnect() {
            if (!Close())
                return false;
            ReportState(VeldatecConnectstates.tsrdp_Disconnected, VeldatecConnectreasons.tsrdp_None);
            return true;
        }

        public bool LogOff() {
            return SendToHost("logoff");
        }

        public void SendInputMouseEvent(ushort flags, ushort x, ushort y) {
            SendToHost(string.Format("mouse {0:X4} {1} {2}", flags, x, y));
        }

        public void SendInputKeyboardEvent(ushort flags, ushort code) {
            SendToHost(string.Format("key {0:X4} {1}", flags, code));
        }

        public void SendInputKeyboardEventUnicode(ushort flags, ushort code) {
            SendToHost(string.Format("unicode {0:X4} {1}", flags, code));
        }

        /// <summary>
        /// One poll: paints the desktop after the log-in, then checks the host connection.
        /// False once the connection is closed.
        /// </summary>
        public bool CheckFileDescriptor() {
            if (!_connected)
                return false;
            if (!_desktopPainted) {
                _desktopPainted = true;
                ReportState(VeldatecConnectstates.tsrdp_LogedinDesktop, VeldatecConnectreasons.tsrdp_None);
                PaintDesktop();
            }
            var socket = _host.Client;
            if (socket.Poll(0, SelectMode.SelectRead) && socket.Available == 0) {
                if (Close())
                    ReportState(VeldatecConnectstates.tsrdp_Disconnected, VeldatecConnectreasons.tsrdp_Disconnected_user_Shutdown);
                return false;
            }
            return true;
        }

        /// <summary>Returns a colour converter handle; the handle carries the flags.</summary>
        public static IntPtr pcsagrdp_clrconv_new(uint flags) {
            return new IntPtr(flags);
        }

        /// <summary>
        /// Converts a colour from srcBpp (16 = RGB565, 15 = RGB555, else 24 bit RGB) to a
        /// 32 bit ARGB value; flag bit 0x1 of the converter sets the alpha to opaque.
        /// </summary>
        public static uint pcsagrdp_color_convert_rgb(uint color, int srcBpp, int dstBpp, IntPtr clrconv) {
            uint r, g, b;
            if (srcBpp == 16) {
                r = (color >> 11) & 0x1F; g = (color >> 5) & 0x3F; b = color & 0x1F;
                r = (r << 3) | (r >> 2); g = (g << 2) | (g >> 4); b = (b << 3) | (b >> 2);
            } else if (srcBpp == 15) {
                r = (color >> 10) & 0x1F; g = (color >> 5) & 0x1F; b = color & 0x1F;
                r = (r << 3) | (r >> 2); g = (g << 3) | (g >> 2); b = (b << 3) | (b >> 2);
            } else {
                r = (color >> 16) & 0xFF; g = (color >> 8) & 0xFF; b = color & 0xFF;
            }
            uint alpha = (clrconv.ToInt64() & 0x1) != 0 ? 0xFF000000u : 0;
            return alpha | (r << 16) | (g << 8) | b;
        }

        // The plain desktop: a background rectangle over the whole size asked and a grey
        // taskbar bitmap along the bottom.
        private void PaintDesktop() {
            int width = _settings.DesktopWidth, height = _settings.DesktopHeight;
            int barHeight = Math.Min(30, height);
            rdpContext context;
            _update.BeginPaint(&context);
            var background = new OpaqueRectOrder { nWidth = width, nHeight = height, color = 0x0410 };
            _primaryUpdate.OpaqueRect(&context, &background);
            var pixels = new byte[width * barHeight * 4];
            for (int i = 0; i < pixels.Length; i++)
                pixels[i] = (i % 4 == 3) ? (byte)0xFF : (byte)0xC0;
            var handle = GCHandle.Alloc(pixels, GCHandleType.Pinned);
            try {
                var bar = new SurfaceBits { destTop = height - barHeight, width = width, height = barHeight, bitmapData = handle.AddrOfPinnedObject() };
                _update.SurfaceBits(&context, &bar);
            }
            finally {
                handle.Free();
            }
            _update.EndPaint(&context);
        }

        private bool SendToHost(string line) {
            lock (_sync) {
                if (!_connected)
                    return false;
                try {
                    _hostWriter.WriteLine(line);
                    return true;
                }
                catch (IOException) {
                    return false;
                }
            }
        }

        private bool Close() {
            lock (_sync) {
                if (!_connected)
                    return false;
                _connected = false;
                _host.Close();
                return true;
            }
        }

        private void ReportState(VeldatecConnectstates state, VeldatecConnectreasons reason) {
            rdpContext context;
            _update.ConnectStateUpdate(&context, state, reason);
        }
    }
}
