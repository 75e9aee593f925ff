using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using TORBELIO.RDPNET;
using TORBELIO.RDPNET.Client;
using Xunit;

public class RdpClientTests {
    // Polls the queue until the dirty regions cover the whole desktop of the given size.
    static Bitmap ScreenOf(RdpClient client, int width, int height) {
        var area = Rectangle.Empty;
        for (int i = 0; i < 500 && area.Size != new Size(width, height); i++) {
            foreach (var item in client.GetBufferdBitmaps()) {
                Assert.Equal(RDPEventArgs.RDPEventTypes.DrawBitmap, item.EventType);
                Assert.Equal(item.Rectangle.Size, item.Bitmap.Size);
                area = area.IsEmpty ? item.Rectangle : Rectangle.Union(area, item.Rectangle);
                item.Dispose();
            }
            Thread.Sleep(10);
        }
        Assert.Equal(new Rectangle(0, 0, width, height), area);
        return client.Bufferbitmap;
    }

    [Fact]
    public void SessionDrawsTakesInputResizesAndDisconnects() {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var states = new List<VeldatecConnectstates>();
        var client = new RdpClient { QueueMode = true };
        client.ConnectState += (s, e) => states.Add(e.CurrentState);
        client.Settings.ServerAdress = "localhost";
        client.Settings.ServerPort = ((IPEndPoint)listener.LocalEndpoint).Port;
        client.Settings.DesktopWidth = 320;
        client.Settings.DesktopHeight = 200;

        Assert.True(client.Connect());
        var host = new StreamReader(listener.AcceptTcpClient().GetStream());
        using (var screen = ScreenOf(client, 320, 200)) {
            Assert.Equal(Color.FromArgb(0, 130, 132).ToArgb(), screen.GetPixel(5, 5).ToArgb());
            Assert.Equal(Color.FromArgb(192, 192, 192).ToArgb(), screen.GetPixel(5, 195).ToArgb());
        }
        Assert.Equal("tsrdp_Connected,tsrdp_LogedinDesktop", string.Join(",", states));

        client.OnKeyboardEvent(RdpClient.KeyboardEventTypes.tsrdp_keydown_flag, 30);
        client.OnMouseEvent(RdpClient.MouseEventTypes.MouseDown, new MouseEventArgs(MouseButtons.Left, 1, 10, 20, 0));
        client.OnMouseEvent(RdpClient.MouseEventTypes.MouseUp, new MouseEventArgs(MouseButtons.Left, 1, 10, 20, 0));
        Assert.Equal("key 4000 30", host.ReadLine());
        Assert.Equal("mouse 9000 10 20", host.ReadLine());
        Assert.Equal("mouse 1000 10 20", host.ReadLine());

        client.DesktopResize(640, 480, 16);
        host = new StreamReader(listener.AcceptTcpClient().GetStream());
        using (var screen = ScreenOf(client, 640, 480))
            Assert.Equal(new Size(640, 480), screen.Size);

        client.Disconnect();
        Assert.Null(host.ReadLine());
        Assert.Equal(VeldatecConnectstates.tsrdp_Disconnected, states.Last());
        listener.Stop();
    }

    [Fact]
    public void RefusedConnectFails() {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        var states = new List<ConnectStateEventArgs>();
        var client = new RdpClient { QueueMode = true };
        client.ConnectState += (s, e) => states.Add(e);
        client.Settings.ServerAdress = "localhost";
        client.Settings.ServerPort = port;

        Assert.False(client.Connect());
        Assert.Equal(VeldatecConnectstates.tsrdp_Disconnected, states.Single().CurrentState);
        Assert.Empty(client.GetBufferdBitmaps());
    }
}
