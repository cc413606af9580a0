// Stand-in for the outside web services (HMRC, DVLA/MOT, SMS gateways, Google geocoding, OIC claims portal, beA gateway) on 127.0.0.1, plus an SMTP sink.
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Web;

public record Req(string Method, string Path, System.Collections.Specialized.NameValueCollection Query, Dictionary<string, string> Headers, string Body)
{
    public string Header(string pName) => Headers.TryGetValue(pName, out var v) ? v : null;
    public JsonNode Json() { try { return JsonNode.Parse(Body); } catch { return null; } }
    public System.Collections.Specialized.NameValueCollection Form() => HttpUtility.ParseQueryString(Body);
}

public record Res(int Status, string Body, string ContentType = "application/json", Dictionary<string, string> Headers = null)
{
    public static Res Json(int pStatus, object pBody, Dictionary<string, string> pHeaders = null) => new(pStatus, pBody as string ?? System.Text.Json.JsonSerializer.Serialize(pBody), "application/json", pHeaders);
}

public static class Program
{
    static readonly object Gate = new();
    static readonly List<(string Method, Regex Path, Func<Req, Match, Res> Handler)> Routes = new();

    public static void Route(string pMethod, string pPattern, Func<Req, Match, Res> pHandler) => Routes.Add((pMethod, new Regex("^" + pPattern + "$", RegexOptions.IgnoreCase), pHandler));

    /// <summary>A JSON object's string member, or null.</summary>
    public static string Str(JsonNode pNode, string pName) => pNode?[pName] is JsonValue v && v.TryGetValue(out string s) ? s : null;

    static string Setting(string pName, string pDefault) => Environment.GetEnvironmentVariable(pName) ?? pDefault;

    public static async Task Main()
    {
        Hmrc.Register();
        Services.Register();
        Oic.Register();
        BeA.Register();
        var lHttp = new TcpListener(IPAddress.Loopback, int.Parse(Setting("WEBSTUB_PORT", "8089")));
        var lSmtp = new TcpListener(IPAddress.Loopback, int.Parse(Setting("WEBSTUB_SMTP_PORT", "2525")));
        Smtp.Folder = Setting("WEBSTUB_MAIL_DIR", Path.Combine(Path.GetTempPath(), "webstub-mail"));
        Directory.CreateDirectory(Smtp.Folder);
        lHttp.Start();
        lSmtp.Start();
        Console.WriteLine($"Web stand-in on {lHttp.LocalEndpoint}, SMTP on {lSmtp.LocalEndpoint}, mail in {Smtp.Folder}");
        _ = Accept(lSmtp, Smtp.Serve);
        await Accept(lHttp, Serve);
    }

    static async Task Accept(TcpListener pListener, Func<TcpClient, Task> pServe)
    {
        while (true)
        {
            TcpClient lClient = await pListener.AcceptTcpClientAsync();
            _ = Task.Run(async () => { try { using (lClient) await pServe(lClient); } catch (Exception ex) { Console.WriteLine(ex.Message); } });
        }
    }

    /// <summary>One HTTP/1.1 request per connection; origin-form or proxy-form ("GET http://host/path") targets.</summary>
    static async Task Serve(TcpClient pClient)
    {
        NetworkStream lStream = pClient.GetStream();
        var lBuffer = new MemoryStream();
        byte[] lChunk = new byte[8192];
        int lHeaderEnd;
        while ((lHeaderEnd = IndexOf(lBuffer, "\r\n\r\n"u8)) < 0)
        {
            int n = await lStream.ReadAsync(lChunk);
            if (n == 0) return;
            lBuffer.Write(lChunk, 0, n);
        }
        string[] lLines = Encoding.ASCII.GetString(lBuffer.GetBuffer(), 0, lHeaderEnd).Split("\r\n");
        string[] lStart = lLines[0].Split(' ');
        var lHeaders = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (string lLine in lLines.Skip(1))
        {
            int i = lLine.IndexOf(':');
            if (i > 0) lHeaders[lLine[..i].Trim()] = lLine[(i + 1)..].Trim();
        }
        int lLength = lHeaders.TryGetValue("Content-Length", out var lLen) ? int.Parse(lLen) : 0;
        if (lLength > 0 && lHeaders.TryGetValue("Expect", out var lExpect) && lExpect.Contains("100-continue", StringComparison.OrdinalIgnoreCase))
            await lStream.WriteAsync("HTTP/1.1 100 Continue\r\n\r\n"u8.ToArray());
        while (lBuffer.Length < lHeaderEnd + 4 + lLength)
        {
            int n = await lStream.ReadAsync(lChunk);
            if (n == 0) break;
            lBuffer.Write(lChunk, 0, n);
        }
        string lBody = Encoding.UTF8.GetString(lBuffer.GetBuffer(), lHeaderEnd + 4, (int)lBuffer.Length - lHeaderEnd - 4);
        string lTarget = lStart[1].StartsWith("http://", StringComparison.OrdinalIgnoreCase) ? new Uri(lStart[1]).PathAndQuery : lStart[1];
        int q = lTarget.IndexOf('?');
        string lPath = Regex.Replace(Uri.UnescapeDataString(q < 0 ? lTarget : lTarget[..q]), "/{2,}", "/");
        var lReq = new Req(lStart[0].ToUpperInvariant(), lPath, HttpUtility.ParseQueryString(q < 0 ? "" : lTarget[(q + 1)..]), lHeaders, lBody);
        Res lRes;
        try { lock (Gate) lRes = Dispatch(lReq); }
        catch (Exception ex) { lRes = new Res(500, ex.Message, "text/plain"); }
        Console.WriteLine($"{lReq.Method} {lReq.Path} -> {lRes.Status}");
        byte[] lOut = Encoding.UTF8.GetBytes(lRes.Body ?? "");
        var lHead = new StringBuilder($"HTTP/1.1 {lRes.Status} {Regex.Replace(((HttpStatusCode)lRes.Status).ToString(), "(?<=[a-z])(?=[A-Z])", " ")}\r\n");
        lHead.Append($"Content-Type: {lRes.ContentType}; charset=utf-8\r\nContent-Length: {lOut.Length}\r\nConnection: close\r\nX-CorrelationId: {Guid.NewGuid()}\r\n");
        foreach (var h in lRes.Headers ?? new()) lHead.Append($"{h.Key}: {h.Value}\r\n");
        await lStream.WriteAsync(Encoding.ASCII.GetBytes(lHead.Append("\r\n").ToString()));
        await lStream.WriteAsync(lOut);
    }

    static Res Dispatch(Req pReq)
    {
        bool lPathKnown = false;
        foreach (var r in Routes)
        {
            Match m = r.Path.Match(pReq.Path);
            if (!m.Success) continue;
            lPathKnown = true;
            if (r.Method == pReq.Method) return r.Handler(pReq, m);
        }
        return lPathKnown ? Res.Json(405, new { code = "METHOD_NOT_ALLOWED", message = "Method not allowed" }) : Res.Json(404, new { code = "MATCHING_RESOURCE_NOT_FOUND", message = "A resource with the name in the request can not be found in the API" });
    }

    static int IndexOf(MemoryStream pBuffer, ReadOnlySpan<byte> pValue) => pBuffer.GetBuffer().AsSpan(0, (int)pBuffer.Length).IndexOf(pValue);
}

/// <summary>SMTP sink: accepts AUTH PLAIN/LOGIN with any credentials and writes each message to Folder as an .eml file.</summary>
public static class Smtp
{
    public static string Folder;
    static int Count;

    public static async Task Serve(TcpClient pClient)
    {
        using var lReader = new StreamReader(pClient.GetStream(), Encoding.Latin1);
        using var lWriter = new StreamWriter(pClient.GetStream(), Encoding.Latin1) { NewLine = "\r\n", AutoFlush = true };
        await lWriter.WriteLineAsync("220 localhost ESMTP stand-in");
        string lLine;
        while ((lLine = await lReader.ReadLineAsync()) != null)
        {
            string lVerb = lLine.Split(' ')[0].ToUpperInvariant();
            if (lVerb == "EHLO") await lWriter.WriteLineAsync("250-localhost\r\n250-AUTH PLAIN LOGIN\r\n250 8BITMIME");
            else if (lVerb == "AUTH")
            {
                string[] lParts = lLine.Split(' ');
                if (lParts[1].Equals("LOGIN", StringComparison.OrdinalIgnoreCase))
                {
                    if (lParts.Length < 3) { await lWriter.WriteLineAsync("334 VXNlcm5hbWU6"); await lReader.ReadLineAsync(); }
                    await lWriter.WriteLineAsync("334 UGFzc3dvcmQ6");
                    await lReader.ReadLineAsync();
                }
                else if (lParts.Length < 3) { await lWriter.WriteLineAsync("334 "); await lReader.ReadLineAsync(); }
                await lWriter.WriteLineAsync("235 2.7.0 Authentication successful");
            }
            else if (lVerb == "DATA")
            {
                await lWriter.WriteLineAsync("354 End data with <CR><LF>.<CR><LF>");
                var lMessage = new StringBuilder();
                while ((lLine = await lReader.ReadLineAsync()) != null && lLine != ".") lMessage.Append(lLine.StartsWith('.') ? lLine[1..] : lLine).Append("\r\n");
                int n = Interlocked.Increment(ref Count);
                File.WriteAllText(Path.Combine(Folder, $"{DateTime.UtcNow:yyyyMMddHHmmssfff}-{n}.eml"), lMessage.ToString(), Encoding.Latin1);
                await lWriter.WriteLineAsync($"250 2.0.0 Ok: queued as {n}");
            }
            else if (lVerb == "QUIT") { await lWriter.WriteLineAsync("221 2.0.0 Bye"); return; }
            else if (lVerb is "HELO" or "MAIL" or "RCPT" or "RSET" or "NOOP") await lWriter.WriteLineAsync("250 2.0.0 Ok");
            else await lWriter.WriteLineAsync("502 5.5.2 Command not recognised");
        }
    }
}
