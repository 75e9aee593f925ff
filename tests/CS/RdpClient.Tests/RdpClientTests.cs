using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using TORBELIO.RDPNET;
using TORBELIO.RDPNET.Client;
using Xunit;

public class RdpClientTests {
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
