// Stand-in for k-mobile's tracker server (an HTTP server the suite posts to), on 127.0.0.1 only.
//   mono TrackerServer.exe <port> [folder]
// In the folder (default: the current one) it logs each request to tracker.log and keeps the
// queue of messages for the devices in messages.txt, one line each: company|user|text.
//   /Tracker/kmobileAlert?...&msgId=N...           records the alert, answers {"status":"OK","MSGID":"N"}
//   /Tracker/kmobileCheckForMsgs?sCompany=C&sUser=U answers the next message queued for C and U as +++<text>, else No Msgs
//   /ping.php                                      answers Ping
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

static class TrackerServer
{
    static string _folder;

    static void Main(string[] args)
    {
        _folder = args.Length > 1 ? args[1] : Directory.GetCurrentDirectory();
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("Tracker stand-in listening on 127.0.0.1:" + args[0]);
        while (true)
        {
            using (var client = listener.AcceptTcpClient())
            {
                try { Serve(client.GetStream()); }
                catch (Exception ex) { Console.WriteLine(ex.Message); }
            }
        }
    }

    static void Serve(NetworkStream stream)
    {
        var reader = new StreamReader(stream, Encoding.ASCII);
        string requestLine = reader.ReadLine() ?? "";
        while (!string.IsNullOrEmpty(reader.ReadLine())) { }   // headers
        string target = requestLine.Split(' ').Skip(1).FirstOrDefault() ?? "/";
        File.AppendAllText(Path.Combine(_folder, "tracker.log"), DateTime.Now.ToString("s") + " " + target + "\n");

        byte[] body = Encoding.UTF8.GetBytes(Answer(target));
        byte[] head = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK\r\nContent-Type: text/plain\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
        stream.Write(head, 0, head.Length);
        stream.Write(body, 0, body.Length);
    }

    static string Answer(string target)
    {
        int q = target.IndexOf('?');
        string path = "/" + (q < 0 ? target : target.Substring(0, q)).TrimStart('/');
        string query = q < 0 ? "" : target.Substring(q + 1);

        if (path.Equals("/Tracker/kmobileAlert", StringComparison.OrdinalIgnoreCase))
            return "{\"status\":\"OK\",\"MSGID\":\"" + Param(query, "msgId") + "\"}";
        if (path.Equals("/Tracker/kmobileCheckForMsgs", StringComparison.OrdinalIgnoreCase))
            return TakeMessage(Param(query, "sCompany"), Param(query, "sUser"));
        if (path.Equals("/ping.php", StringComparison.OrdinalIgnoreCase))
            return "Ping";
        return "Unknown request";
    }

    static string Param(string query, string name)
    {
        foreach (string pair in query.Split('&'))
        {
            int eq = pair.IndexOf('=');
            if (eq > 0 && pair.Substring(0, eq).Equals(name, StringComparison.OrdinalIgnoreCase))
                return Uri.UnescapeDataString(pair.Substring(eq + 1));
        }
        return "";
    }

    static string TakeMessage(string company, string user)
    {
        string file = Path.Combine(_folder, "messages.txt");
        var lines = File.Exists(file) ? File.ReadAllLines(file).ToList() : new System.Collections.Generic.List<string>();
        int i = lines.FindIndex(l =>
        {
            string[] p = l.Split(new[] { '|' }, 3);
            return p.Length == 3 && p[0].Equals(company, StringComparison.OrdinalIgnoreCase) && p[1].Equals(user, StringComparison.OrdinalIgnoreCase);
        });
        if (i < 0) return "No Msgs";
        string text = lines[i].Split(new[] { '|' }, 3)[2];
        lines.RemoveAt(i);
        File.WriteAllLines(file, lines);
        return "+++" + text;
    }
}
