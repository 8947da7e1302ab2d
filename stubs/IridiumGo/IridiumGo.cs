// Stand-in for the Iridium GO satellite terminal's SOAP web service, the two calls the program's
// IridiumGo client makes: getStatus and performTask (tasks SetParameters = 1, SetState = 2,
// PowerOnGPS = 3). An HTTP server on 127.0.0.1 that keeps the device's state: the internet link goes
// Disconnected (0) -> Dialing (1) -> Connected (4) a few seconds after a "set state" true request and
// back to Disconnected on "set state" false; the GPS is powered on by its task. Requests with another
// user name or password than the device's get a SOAP fault. The link itself is plain TCP on this
// machine, so the telnet connection the program then opens reaches the message-server stand-in.
// Usage: IridiumGo.exe [port (8090)] [user:password (guest:guest)] [signal 0-5 (5)] [dial seconds (2)]
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

static class IridiumGo
{
    const string Sdk = "http://iridiumgo.lan/sdk/";
    static readonly object Sync = new object();
    static string user = "guest", password = "guest";
    static int signal = 5, dialSeconds = 2;
    static int connectionStatus;        // 0 Disconnected, 1 Dialing, 4 Connected
    static DateTime connectedAt;
    static bool gpsOn;
    static string dialNumber = "";

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 8090;
        if (args.Length > 1) { user = args[1].Split(':')[0]; password = args[1].Substring(user.Length + 1); }
        if (args.Length > 2) signal = int.Parse(args[2]);
        if (args.Length > 3) dialSeconds = int.Parse(args[3]);
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        listener.Start();
        Console.WriteLine("Iridium GO stand-in on http://127.0.0.1:" + port + "/");
        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            ThreadPool.QueueUserWorkItem(_ => Answer(context));
        }
    }

    static void Answer(HttpListenerContext context)
    {
        string reply;
        try
        {
            XDocument request;
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) request = XDocument.Parse(reader.ReadToEnd());
            XElement call = request.Root.Elements().First(e => e.Name.LocalName == "Body").Elements().First();
            XElement credentials = Child(call, "userCredentials");
            if (Text(credentials, "userName") != user || Text(credentials, "password") != password)
                reply = Fault("Invalid user name or password");
            else if (call.Name.LocalName == "getStatus") reply = Envelope(new XElement(XName.Get("getStatusResponse", Sdk), Member(GetStatus(), credentials)));
            else if (call.Name.LocalName == "performTask") reply = Envelope(new XElement(XName.Get("performTaskResponse", Sdk), Member(PerformTask(call), credentials)));
            else reply = Fault("Operation not supported: " + call.Name.LocalName);
            Console.WriteLine(call.Name.LocalName + " -> link " + connectionStatus + (gpsOn ? ", GPS on" : ""));
        }
        catch (Exception ex)
        {
            reply = Fault(ex.Message);
        }
        byte[] body = Encoding.UTF8.GetBytes(reply);
        context.Response.StatusCode = reply.Contains("<s:Fault>") ? 500 : 200;
        context.Response.ContentType = "text/xml; charset=utf-8";
        context.Response.ContentLength64 = body.Length;
        context.Response.OutputStream.Write(body, 0, body.Length);
        context.Response.Close();
    }

    // The contract leaves the body members unqualified; some clients (Mono's) qualify them with the
    // wrapper's namespace and read the reply the same way, so the reply's member follows the request's.
    static XElement Member(XElement member, XElement credentials)
    {
        member.Name = XName.Get(member.Name.LocalName, credentials.Name.NamespaceName);
        return member;
    }

    static XElement Child(XElement parent, string name)
    {
        return parent == null ? null : parent.Elements().FirstOrDefault(e => e.Name.LocalName == name);
    }

    static string Text(XElement parent, string name)
    {
        XElement child = Child(parent, name);
        return child == null ? null : child.Value;
    }

    static XElement GetStatus()
    {
        lock (Sync)
        {
            if (connectionStatus == 1 && DateTime.UtcNow >= connectedAt) connectionStatus = 4;
            var output = new XElement("statusOutput");
            Action<string, object> add = (name, value) => output.Add(new XElement("status", new XElement("name", name), new XElement("value", value)));
            add("Iridium signal strength", signal);
            add("Battery capacity", 100);
            add("Iridium registration", signal > 0 ? "registered" : "not registered");
            add("Internet connection status", connectionStatus);
            add("Is GPS powered on", gpsOn ? "true" : "false");
            add("Valid location data", "false");
            return output;
        }
    }

    // One result a task, in the codes the device answers: 0 done, 1 in progress, 3 a connection is
    // already active, 4 no active connection.
    static XElement PerformTask(XElement call)
    {
        var results = new XElement("parameters", new XElement("error", 0));
        XElement list = Child(call, "taskList");
        foreach (XElement task in list == null ? Enumerable.Empty<XElement>() : list.Elements())
        {
            int taskID = int.Parse(Text(task, "taskID"));
            var options = task.Elements().Where(e => e.Name.LocalName == "options").ToDictionary(o => Text(o, "name"), o => Text(o, "value"));
            int code = 0;
            lock (Sync)
            {
                if (options.ContainsKey("Dial number")) dialNumber = options["Dial number"];
                if ((taskID == 1 || taskID == 2) && options.ContainsKey("set state"))
                {
                    if (options["set state"] == "true")
                    {
                        if (connectionStatus != 0) code = 3;
                        else
                        {
                            code = 1;
                            connectionStatus = 1;
                            connectedAt = DateTime.UtcNow.AddSeconds(dialSeconds);
                            Console.WriteLine("Dialing " + dialNumber);
                        }
                    }
                    else
                    {
                        code = connectionStatus == 0 ? 4 : 1;
                        connectionStatus = 0;
                    }
                }
                else if (taskID == 3) gpsOn = true;
                else if (taskID != 1) code = 5;
            }
            results.Add(new XElement("taskResults", new XElement("responseCode", code)));
        }
        return results;
    }

    static string Envelope(XElement body)
    {
        XNamespace s = "http://schemas.xmlsoap.org/soap/envelope/";
        return new XElement(s + "Envelope", new XAttribute(XNamespace.Xmlns + "s", s), new XElement(s + "Body", body)).ToString(SaveOptions.DisableFormatting);
    }

    static string Fault(string text)
    {
        return "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><s:Fault><faultcode>s:Client</faultcode><faultstring>" +
            System.Security.SecurityElement.Escape(text) + "</faultstring></s:Fault></s:Body></s:Envelope>";
    }
}
