/*
 * Tests the cUDP wrapper over real loopback sockets. Each test sets LocalPort to "0", and
 * sometimes RemoteHost and RemotePort, then opens the wrapper, trades datagrams with a plain
 * UdpClient and closes it in a finally block. The tests require that port "0" is replaced by the
 * bound port and that incoming bytes reach both the MessageReceived and Received events. They also
 * require that Send encodes text as code page 1252, returns -1 on success and 0 when it cannot
 * send, and that failures go through Err.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using cUDPSock;
using Xunit;

public class UdpTests
{
    [Theory]
    [InlineData("Connect")]
    [InlineData("Listen")]
    [InlineData("Bind")]
    public void EachEntryPointBindsAPortAndRaisesBothEventsWithTheSenderAgainAfterClose(string entryPoint)
    {
        var raw = new BlockingCollection<byte[]>();
        var text = new BlockingCollection<string>();
        var udp = new cUDP { LocalPort = "0" };
        udp.MessageReceived += (ref cUDP client, byte[] data) => raw.Add(data);
        udp.Received += s => text.Add(s);
        // The same instance is opened twice, with Close in the finally block each pass, so the
        // second pass checks that it works again after Close.
        for (int open = 0; open < 2; open++)
        try
        {
            udp.LocalPort = "0";
            // Invoke with null arguments needs each entry point to be a public method with no
            // parameters that returns true.
            Assert.Equal(true, typeof(cUDP).GetMethod(entryPoint).Invoke(udp, null));
            Assert.NotEqual("0", udp.LocalPort);
            using (var sender = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                sender.Send(new byte[] { 0x41, 0xE5 }, 2, new IPEndPoint(IPAddress.Loopback, int.Parse(udp.LocalPort)));
                byte[] data;
                string s;
                // TryTake waits up to 2000 ms because the handler may add the data from another
                // thread.
                Assert.True(raw.TryTake(out data, 2000));
                Assert.Equal(new byte[] { 0x41, 0xE5 }, data);
                Assert.True(text.TryTake(out s, 2000));
                // 0x41 and 0xE5 decode to "Aå" only under code page 1252.
                Assert.Equal("Aå", s);
                Assert.Equal("127.0.0.1", udp.RemoteHost);
                // RemotePort must be the sender's ephemeral port.
                Assert.Equal(((IPEndPoint)sender.Client.LocalEndPoint).Port.ToString(), udp.RemotePort);
            }
        }
        finally
        {
            udp.Close();
        }
    }

    [Fact]
    public void SendEncodes1252AndSendsTheBroadcastToTheBroadcastAddressSetting()
    {
        // Bound to 127.255.255.255, the receiver gets only what is sent to that address.
        using (var receiver = new UdpClient(new IPEndPoint(IPAddress.Parse("127.255.255.255"), 0)))
        {
            receiver.Client.ReceiveTimeout = 2000;
            var udp = new cUDP { LocalPort = "0", RemoteHost = "255.255.255.255" };
            udp.RemotePort = ((IPEndPoint)receiver.Client.LocalEndPoint).Port.ToString();
            udp.Bind();
            try
            {
                IPEndPoint from = null;
                // "Sätt" is one byte per character in code page 1252, with ä as 0xE4.
                Assert.Equal(-1, udp.Send("Sätt"));
                Assert.Equal(new byte[] { 0x53, 0xE4, 0x74, 0x74 }, receiver.Receive(ref from));
                Assert.Equal(-1, udp.Send(new byte[] { 1, 2 }));
                Assert.Equal(new byte[] { 1, 2 }, receiver.Receive(ref from));
            }
            finally
            {
                udp.Close();
            }
        }
    }

    [Fact]
    public void SendGivesZeroWhenUnboundOnAHostNameAndWhenClosedAndReportsOnlyTheHostName()
    {
        var errors = new List<string>();
        var udp = new cUDP { LocalPort = "0", RemoteHost = "127.0.0.1", RemotePort = "9" };
        udp.Err += (ref cUDP client, string s) => errors.Add(s);
        // Before Bind, Send gives 0 without raising Err, since the single error counted later
        // comes from the host name.
        Assert.Equal(0, udp.Send("x"));

        udp.Bind();
        udp.RemoteHost = "unit.example";
        Assert.Equal(0, udp.Send("x"));
        Assert.Single(errors);

        udp.Close();
        udp.RemoteHost = "127.0.0.1";
        // After Close, Send gives 0 and raises no further Err.
        Assert.Equal(0, udp.Send(new byte[] { 1 }));
        Assert.Single(errors);
    }

    [Fact]
    public void BindReportsAnAddressItCannotUse()
    {
        var errors = new List<string>();
        var udp = new cUDP { LocalPort = "0", ListenOnIP = "not an address" };
        udp.Err += (ref cUDP client, string s) => errors.Add(s);
        // An unparsable ListenOnIP makes Bind return false and raise Err exactly once.
        Assert.False(udp.Bind());
        Assert.Single(errors);
    }
}
