/*
 * Checks that a host started with automatic server finding enabled sends mDNS packets that name
 * the service and the configured host name.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;

/// <summary>mDNS advertising when ServerFinding:FindAutomatically is set.</summary>
[Collection("api")]
public class DiscoveryTests(ApiFixture api)
{
    [Fact]
    public async Task ServerIsAnnouncedOnTheMdnsGroup()
    {
        using var udp = new UdpClient();
        udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
        udp.Client.Bind(new IPEndPoint(IPAddress.Any, 5353));
        udp.JoinMulticastGroup(IPAddress.Parse("224.0.0.251"));
        // The derived host reads these variables when CreateClient starts it. The flag is cleared
        // right afterwards so later hosts do not advertise, and the settings are reset because the
        // start reloaded them.
        Environment.SetEnvironmentVariable("ServerFinding__FindAutomatically", "true");
        Environment.SetEnvironmentVariable("ServerFinding__ServerName", "Testserver");
        using var advertised = api.WithWebHostBuilder(_ => { });
        advertised.CreateClient();
        Environment.SetEnvironmentVariable("ServerFinding__FindAutomatically", null);
        ApiFixture.UseTestSettings();
        // Unrelated mDNS packets are skipped. If none naming the service arrives within 15
        // seconds, ReceiveAsync is cancelled and the test fails.
        using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(15));
        string packet;
        do
        {
            packet = Encoding.ASCII.GetString((await udp.ReceiveAsync(timeout.Token)).Buffer);
        } while (!packet.Contains("_TicketsystemAPI"));
        Assert.Contains("hostname=Testserver", packet);
    }
}
