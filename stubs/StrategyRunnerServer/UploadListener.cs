// The file-upload pages of the signals and trading simulator servers (not here), as the clients
// post to them with WebClient.UploadFile (multipart/form-data, "?UserId=<customer number>"): an
// HTTP listener on 127.0.0.1 that stores each posted file under <folder>/<UserId>/<file name>
// and serves the stored files back by that path (the trading simulator's students download a
// session's data so).
using System;
using System.IO;
using System.Net;
using System.Text;

public sealed class UploadListener : IDisposable
{
    readonly HttpListener moListener = new HttpListener();
    readonly string msDir;

    /// <summary>Raised with the customer number and the stored file's path.</summary>
    public event Action<int, string> FileReceived;

    public UploadListener(int nPort, string sDir)
    {
        msDir = Path.GetFullPath(sDir);
        moListener.Prefixes.Add("http://127.0.0.1:" + nPort + "/");
        moListener.Start();
        moListener.BeginGetContext(OnContext, null);
    }

    public string Folder { get { return msDir; } }

    void OnContext(IAsyncResult oResult)
    {
        HttpListenerContext oContext;
        try
        {
            oContext = moListener.EndGetContext(oResult);
            moListener.BeginGetContext(OnContext, null);
        }
        catch (Exception)
        {
            return; // stopped
        }
        try
        {
            if (oContext.Request.HttpMethod == "POST")
                Receive(oContext);
            else
                Send(oContext);
        }
        catch (Exception ex)
        {
            Reply(oContext, 500, ex.Message);
        }
    }

    void Receive(HttpListenerContext oContext)
    {
        int nUserId;
        if (!int.TryParse(oContext.Request.QueryString["UserId"], out nUserId))
        {
            Reply(oContext, 400, "No UserId.");
            return;
        }
        byte[] anBody;
        using (var oBody = new MemoryStream())
        {
            oContext.Request.InputStream.CopyTo(oBody);
            anBody = oBody.ToArray();
        }

        // One part: --boundary CRLF headers CRLF CRLF data CRLF --boundary--
        string sBoundary = "--" + oContext.Request.ContentType.Split(new[] { "boundary=" }, StringSplitOptions.None)[1].Trim('"');
        int nHeaders = IndexOf(anBody, Encoding.ASCII.GetBytes(sBoundary), 0) + sBoundary.Length;
        int nData = IndexOf(anBody, Encoding.ASCII.GetBytes("\r\n\r\n"), nHeaders) + 4;
        int nEnd = IndexOf(anBody, Encoding.ASCII.GetBytes("\r\n" + sBoundary), nData);
        string sHeaders = Encoding.UTF8.GetString(anBody, nHeaders, nData - nHeaders);
        string sFile = sHeaders.Split(new[] { "filename=\"" }, StringSplitOptions.None)[1].Split('"')[0];
        sFile = Path.GetFileName(sFile.Replace('\\', '/'));

        string sPath = Path.Combine(msDir, nUserId.ToString(), sFile);
        Directory.CreateDirectory(Path.GetDirectoryName(sPath));
        using (var oFile = new FileStream(sPath, FileMode.Create))
            oFile.Write(anBody, nData, nEnd - nData);
        if (FileReceived != null)
            FileReceived(nUserId, sPath);
        Reply(oContext, 200, "OK");
    }

    void Send(HttpListenerContext oContext)
    {
        string sPath = Path.GetFullPath(Path.Combine(msDir, oContext.Request.Url.AbsolutePath.TrimStart('/')));
        if (!sPath.StartsWith(msDir + Path.DirectorySeparatorChar) || !File.Exists(sPath))
        {
            Reply(oContext, 404, "Not found.");
            return;
        }
        byte[] anData = File.ReadAllBytes(sPath);
        oContext.Response.ContentType = "application/octet-stream";
        oContext.Response.OutputStream.Write(anData, 0, anData.Length);
        oContext.Response.Close();
    }

    static void Reply(HttpListenerContext oContext, int nStatus, string sText)
    {
        byte[] anText = Encoding.UTF8.GetBytes(sText);
        oContext.Response.StatusCode = nStatus;
        oContext.Response.OutputStream.Write(anText, 0, anText.Length);
        oContext.Response.Close();
    }

    static int IndexOf(byte[] anData, byte[] anFind, int nStart)
    {
        for (int i = nStart; i <= anData.Length - anFind.Length; i++)
        {
            int j = 0;
            while (j < anFind.Length && anData[i + j] == anFind[j])
                j++;
            if (j == anFind.Length)
                return i;
        }
        throw new InvalidDataException("Malformed upload.");
    }

    public void Dispose()
    {
        moListener.Close();
    }
}
