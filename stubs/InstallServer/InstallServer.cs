// Stand-in for DalreNia's activation/report server (InstallManager.aspx), which 002's installer
// reads with XmlDocument.Load after each install and uninstall. It listens on this machine at the
// prefix given as its first argument (default http://127.0.0.1:8085/), appends each report (the
// query: InstallAction, InstallType, Product and RegKey) as one line to the file given as its second
// argument (default /tmp/InstallServer.log), and refuses every activation: it never answers "Success".
using System;
using System.IO;
using System.Net;
using System.Text;

class InstallServer
{
    static void Main(string[] args)
    {
        HttpListener listener = new HttpListener();
        string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8085/";
        listener.Prefixes.Add(prefix);
        string log = args.Length > 1 ? args[1] : "/tmp/InstallServer.log";
        listener.Start();
        Console.WriteLine("InstallServer stand-in at " + prefix + ", reports to " + log);
        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            string report = Uri.UnescapeDataString(context.Request.Url.Query.TrimStart('?'));
            File.AppendAllText(log, report + Environment.NewLine);
            Console.WriteLine(report);
            byte[] answer = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><InstallManager><ActivationResponse>Activation refused: this machine's server stand-in activates nothing.</ActivationResponse></InstallManager>");
            context.Response.ContentType = "text/xml";
            context.Response.OutputStream.Write(answer, 0, answer.Length);
            context.Response.Close();
        }
    }
}
