// Stand-in for the web service that the connector (GaltarixTorrovioConnector) calls; the real service is not here.
// A small SOAP 1.1 server on 127.0.0.1 (port, user, password and store file from App.config):
// it serves its own WSDL at /svc?wsdl, checks Basic authentication, stores each document it is
// sent as one line in the store file and answers with its ID, and answers with
// ProcessInfo.pyErrors[].pyMessages[].pyErrorMessage[] when a required field is empty.
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

static class Program
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace Tns = "urn:torrovio-stub";
    static readonly XNamespace Arrays = "http://schemas.microsoft.com/2003/10/Serialization/Arrays";
    static readonly string[] Required = { "DocumentId", "Title" };

    static void Main()
    {
        var settings = ConfigurationManager.AppSettings;
        string address = "http://127.0.0.1:" + settings["Port"] + "/svc/";
        string store = Path.GetFullPath(settings["StoreFile"]);
        string wsdl = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TorrovioService.wsdl"));
        var listener = new HttpListener();
        listener.Prefixes.Add(address);
        listener.Start();
        Console.WriteLine("Torrovio stand-in listening on " + address + " (WSDL at " + address.TrimEnd('/') + "?wsdl), storing in " + store);
        while (true)
        {
            var context = listener.GetContext();
            try
            {
                Handle(context, settings["User"], settings["Password"], wsdl.Replace("ADDRESS", address.TrimEnd('/')), store);
            }
            catch (Exception ex)
            {
                Console.WriteLine("error: " + ex.Message);
                context.Response.StatusCode = 500;
            }
            context.Response.Close();
        }
    }

    static void Handle(HttpListenerContext context, string user, string password, string wsdl, string store)
    {
        var response = context.Response;
        string expected = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
        if (context.Request.Headers["Authorization"] != expected)
        {
            response.StatusCode = 401;
            response.AddHeader("WWW-Authenticate", "Basic realm=\"torrovio\"");
            return;
        }
        string answer;
        if (context.Request.HttpMethod == "GET")
        {
            answer = wsdl;
        }
        else
        {
            var body = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
            answer = new XDocument(new XElement(Soap + "Envelope", new XElement(Soap + "Body",
                body.Name.LocalName == "StoreDocument" ? Store(body, store) : Lookup(body, store)))).ToString();
        }
        byte[] bytes = Encoding.UTF8.GetBytes(answer);
        response.ContentType = "text/xml; charset=utf-8";
        response.OutputStream.Write(bytes, 0, bytes.Length);
    }

    static XElement Store(XElement request, string store)
    {
        var missing = Required.Where(name => string.IsNullOrEmpty((string)request.Element(Tns + name))).ToArray();
        if (missing.Length > 0)
            return Result("StoreDocument", Errors(missing.Select(name => name + " is required")));
        string id = Guid.NewGuid().ToString("N");
        string line = id + "\t" + string.Join("\t", request.Elements().Select(e => e.Name.LocalName + "=" + (e.HasElements
            ? string.Join("|", e.Elements().Select(r => r.HasElements ? string.Join(",", r.Elements().Select(c => c.Name.LocalName + ":" + c.Value)) : r.Value))
            : e.Value)));
        File.AppendAllText(store, line + Environment.NewLine);
        Console.WriteLine("stored " + line);
        return Result("StoreDocument", new XElement(Tns + "ID", id));
    }

    static XElement Lookup(XElement request, string store)
    {
        string id = (string)request.Element(Tns + "ID") ?? "";
        string line = File.Exists(store) ? File.ReadLines(store).FirstOrDefault(l => l.StartsWith(id + "\t")) : null;
        if (id.Length == 0 || line == null)
            return Result("LookupDocument", Errors(new[] { "No document " + id }));
        return Result("LookupDocument", new XElement(Tns + "ID", line));
    }

    static XElement Result(string operation, XElement content)
    {
        return new XElement(Tns + (operation + "Response"), new XElement(Tns + (operation + "Result"), content));
    }

    static XElement Errors(System.Collections.Generic.IEnumerable<string> messages)
    {
        return new XElement(Tns + "ProcessInfo", new XElement(Tns + "pyErrors", new XElement(Tns + "PyError",
            new XElement(Tns + "pyMessages", new XElement(Tns + "PyMessage", new XElement(Tns + "pyErrorMessage",
                messages.Select(m => new XElement(Arrays + "string", m))))))));
    }
}
