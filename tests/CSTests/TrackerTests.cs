/*
 * Checks obraNex's Tracker and WebClient against a throwaway HTTP listener on a free loopback
 * port. In each test an answer function chooses the reply body, and the Tracker or WebClient is
 * pointed at the listener's base address. Tracker results are read from its QueueChanged event,
 * whose sStatus string is what the tests compare.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using obraNex;
using Xunit;

public class TrackerTests
{
    // An HTTP listener on 127.0.0.1 that answers each request with the given body (sent chunked).
    static HttpListener Listen(Func<HttpListenerRequest, string> answer, out string server)
    {
        // Binding port 0 lets the OS choose a free port; the probe is then stopped so that
        // HttpListener can take that port.
        var probe = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var l = new HttpListener();
        server = "http://127.0.0.1:" + port + "/";
        l.Prefixes.Add(server);
        l.Start();
        new Thread(() =>
        {
            try
            {
                // The loop only ends when the listener is disposed, which makes GetContext throw.
                // The empty catch then ends the thread, and IsBackground keeps the thread from
                // holding the test process open.
                while (true)
                {
                    var ctx = l.GetContext();
                    var body = Encoding.UTF8.GetBytes(answer(ctx.Request));
                    ctx.Response.OutputStream.Write(body, 0, body.Length);
                    ctx.Response.Close();
                }
            }
            catch { }
        }) { IsBackground = true }.Start();
        return l;
    }

    static string Await(Tracker t, Action start)
    {
        string status = null;
        var done = new ManualResetEvent(false);
        // The handler is attached before start() runs, so an answer that comes back fast still
        // sets status.
        t.QueueChanged += (s, e) => { status = ((QueueChangedEventArgs)e).sStatus; done.Set(); };
        start();
        // Fails the test if no QueueChanged event arrives within 10 seconds.
        Assert.True(done.WaitOne(10000));
        return status;
    }

    [Fact]
    public void PostURLRaisesQueueChangedWithTheServersMsgId()
    {
        string asked = null;
        using (var l = Listen(q => { asked = q.Url.PathAndQuery; return "{\"status\":\"OK\",\"MSGID\":\"42\"}"; }, out string server))
        {
            var t = new Tracker();
            t.SetServer(server);
            // The MSGID from the JSON answer comes back as "ACK:42". The path asked for shows the
            // relative URL was joined to the server address with a single slash.
            Assert.Equal("ACK:42", Await(t, () => t.PostURL("Tracker/kmobileAlert?msgId=42")));
            Assert.Equal("/Tracker/kmobileAlert?msgId=42", asked);
        }
    }

    [Fact]
    public void PostURLPassesOnAnAnswerThatIsNotOK()
    {
        using (var l = Listen(q => "No Msgs", out string server))
        {
            var t = new Tracker();
            t.SetServer(server);
            // An answer that is not JSON with status OK is passed on whole after "ACK:".
            Assert.Equal("ACK:No Msgs", Await(t, () => t.PostURL("Tracker/kmobileCheckForMsgs")));
        }
    }

    [Fact]
    public void GetURLResponceWritesTheAnswerToTheFile()
    {
        string file = Path.GetTempFileName();
        using (var l = Listen(q => "+++hello", out string server))
        {
            var t = new Tracker();
            t.SetServer(server);
            // The status is DOWNLOADACK, and the file holds the answer body unchanged.
            Assert.Equal("DOWNLOADACK", Await(t, () => t.GetURLResponce("Tracker/kmobileCheckForMsgs", file)));
            Assert.Equal("+++hello", File.ReadAllText(file));
        }
    }

    [Fact]
    public void WebClientReportsProgressAndReadsAChunkedAnswerWhole()
    {
        string file = Path.GetTempFileName();
        // A GET gets the fixed text; any other method gets its own body echoed back, followed by
        // 20000 bytes of padding.
        using (var l = Listen(q => q.HttpMethod == "GET" ? "+++hello" : new StreamReader(q.InputStream, Encoding.UTF8).ReadToEnd() + new string('x', 20000), out string server))
        {
            var wc = new obraNex.WebClient();
            long received = 0;
            wc.DownloadProgressChanged += (s, e) => received = e.BytesReceived;
            wc.DownloadFile(new Uri(server), file);
            Assert.Equal("+++hello", File.ReadAllText(file));
            Assert.Equal("+++hello", wc.DownloadString(new Uri(server)));
            // 8 is the byte length of "+++hello", the last progress count that DownloadString
            // reported.
            Assert.Equal(8, received);
            // the answer echoes what was sent, in UTF-8, then 20000 more bytes
            Assert.Equal("Zoë" + new string('x', 20000), Encoding.UTF8.GetString(wc.UploadString(new Uri(server), "POST", "Zoë")));
        }
    }

    [Fact]
    public void WebClientWorksAgainAfterACancelledDownload()
    {
        using (var l = Listen(q => { Thread.Sleep(300); return "+++hello"; }, out string server))
        {
            var wc = new obraNex.WebClient();
            // The cancel comes while the listener is still sleeping its 300 ms. The synchronous
            // download on the same instance must then still succeed.
            wc.DownloadStringAsync(new Uri(server), null);
            wc.CancelAsync();
            Assert.Equal("+++hello", wc.DownloadString(new Uri(server)));
        }
    }
}
