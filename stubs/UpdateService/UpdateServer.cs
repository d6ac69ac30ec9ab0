// Stand-in for the package update web service (SoftwareInformation, SOAP 1.1) that the add-in's
// VersionCheck asks for the latest build of a package. It listens on 127.0.0.1 only and answers
// GetLatestBuildVersion from the versions it was given; an unknown package gets an empty answer.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace UpdateService
{
  /// <summary>
  /// Serves requests one at a time on a background thread: Serve blocks in GetContext until Dispose
  /// closes the listener, and Answer reads the first child of the GetLatestBuildVersion element,
  /// looks it up in its own copy of the given map, and replies with a SOAP envelope, or with a
  /// fault and status 500.
  /// </summary>
  public sealed class UpdateServer : IDisposable
  {
    private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    private static readonly XNamespace Service = "http://tempuri.org/";

    private readonly HttpListener _listener = new HttpListener();
    private readonly IDictionary<string, string> _latestBuilds;
    private readonly Thread _thread;

    /// <summary>Starts answering at http://127.0.0.1:port/; latestBuilds maps package names to build strings.</summary>
    public UpdateServer(int port, IDictionary<string, string> latestBuilds)
    {
      _latestBuilds = new Dictionary<string, string>(latestBuilds);
      _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
      _listener.Start();
      _thread = new Thread(Serve) { IsBackground = true };
      _thread.Start();
    }

    public void Dispose()
    {
      _listener.Close();
    }

    private void Serve()
    {
      while (_listener.IsListening)
      {
        HttpListenerContext context;
        try
        {
          context = _listener.GetContext();
        }
        catch (Exception)
        {
          return;
        }
        Answer(context);
      }
    }

    private void Answer(HttpListenerContext context)
    {
      try
      {
        XDocument request;
        using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
          request = XDocument.Load(reader);
        XElement call = request.Root.Element(Soap + "Body")?.Element(Service + "GetLatestBuildVersion");
        if (call == null)
        {
          Reply(context, 500, Fault("Unknown operation"));
          return;
        }
        string package = (string)call.Elements().FirstOrDefault() ?? "";
        string build;
        _latestBuilds.TryGetValue(package, out build);
        Reply(context, 200, Envelope(new XElement(Service + "GetLatestBuildVersionResponse",
          new XElement(Service + "GetLatestBuildVersionResult", build ?? ""))));
      }
      catch (Exception ex)
      {
        Reply(context, 500, Fault(ex.Message));
      }
    }

    private static XDocument Envelope(XElement body)
    {
      return new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", body)));
    }

    private static XDocument Fault(string text)
    {
      return Envelope(new XElement(Soap + "Fault", new XElement("faultcode", "soap:Client"), new XElement("faultstring", text)));
    }

    private static void Reply(HttpListenerContext context, int status, XDocument answer)
    {
      byte[] bytes = Encoding.UTF8.GetBytes(answer.Declaration + answer.ToString(SaveOptions.DisableFormatting));
      context.Response.StatusCode = status;
      context.Response.ContentType = "text/xml; charset=utf-8";
      context.Response.ContentLength64 = bytes.Length;
      context.Response.OutputStream.Write(bytes, 0, bytes.Length);
      context.Response.Close();
    }
  }
}
