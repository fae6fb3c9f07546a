// Stand-in for the GXTrader FIX server (not here) that 031's CTranscendClient logs on to: FIX 4.2
// over TCP on 127.0.0.1, written from what the client sends and reads. A logon on a plain session
// is the gateway probe: it is answered with this server's own address. A session that asks for
// encryption ("Encryption" e-mail) gets an RSA key, takes the client's AES key, and reads the
// client's encrypted frames from then on (it writes plain ones, which the client also reads). The
// trader's logon on such a session is checked against the one trader it knows (the password's
// SHA-512 hash, RSA encrypted by the client) and answered with the logon, the routes and the
// account; a wrong login is rejected. New orders are acknowledged with an execution report and
// held working (there is no market here to fill them); a replace moves a working order to its new
// client ID and acknowledges it again; a cancel of a working order is answered with a cancelled
// execution report, of an unknown order (cancel or replace) with an order cancel reject.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace FixAcceptorStandIn
{
    public sealed class FixAcceptor
    {
        const char SOH = '\u0001';
        readonly TcpListener moListener;
        readonly string msHost, msUser, msPassword, msAccount;
        readonly double mdCash;
        readonly object moLock = new object();
        readonly List<TcpClient> moClients = new List<TcpClient>();
        int mnOrderID;
        volatile bool mbStop;

        /// <summary>The orders each account holds working, by the client's order ID.</summary>
        public readonly Dictionary<string, Dictionary<string, string>> WorkingOrders = new Dictionary<string, Dictionary<string, string>>();

        public FixAcceptor(string sHost, int nPort, string sUser, string sPassword, string sAccount, double dCash)
        {
            msHost = sHost; msUser = sUser; msPassword = sPassword; msAccount = sAccount; mdCash = dCash;
            moListener = new TcpListener(IPAddress.Parse(sHost), nPort);
        }

        /// <summary>The port it listens on (a free one when started with 0).</summary>
        public int Port => ((IPEndPoint)moListener.LocalEndpoint).Port;

        public void Start()
        {
            moListener.Start();
            new Thread(Accept) { IsBackground = true, Name = "FixAcceptor" }.Start();
        }

        public void Stop()
        {
            mbStop = true;
            moListener.Stop();
            lock (moLock) foreach (TcpClient oClient in moClients) oClient.Close();
        }

        void Accept()
        {
            while (!mbStop)
            {
                TcpClient oClient;
                try { oClient = moListener.AcceptTcpClient(); } catch (Exception) { return; }
                lock (moLock) moClients.Add(oClient);
                new Thread(() => new Session(this, oClient).Run()) { IsBackground = true, Name = "FixSession" }.Start();
            }
        }

        /// <summary>One client's connection: its sequence number, keys and reading loop.</summary>
        sealed class Session
        {
            readonly FixAcceptor moServer;
            readonly TcpClient moClient;
            readonly NetworkStream moStream;
            RSACryptoServiceProvider moRSA;
            byte[] mabAESKey;
            int mnSendSeq = 1;

            public Session(FixAcceptor oServer, TcpClient oClient)
            {
                moServer = oServer; moClient = oClient; moStream = oClient.GetStream();
            }

            public void Run()
            {
                try
                {
                    Dictionary<string, string> oMsg;
                    while ((oMsg = ReadMessage()) != null)
                        if (!Handle(oMsg)) break;
                }
                catch (IOException) { }
                catch (ObjectDisposedException) { }
                finally { moClient.Close(); }
            }

            /// <summary>The next message's fields (the first of a tag wins), decrypted when it came in an SSL frame; null at the end.</summary>
            Dictionary<string, string> ReadMessage()
            {
                string sBegin = ReadField(), sLength = ReadField();
                if (sBegin == null || sLength == null) return null;
                byte[] abBody = ReadBytes(int.Parse(sLength.Substring(2)));
                byte[] abTrailer = ReadBytes(7);
                byte[] abMessage;
                if (sBegin.StartsWith("8=SSL", StringComparison.Ordinal))
                {
                    // 35=C|58=<IV>|9757=<AES cipher text>| : the client's whole message, encrypted.
                    string sBody = Encoding.ASCII.GetString(abBody);
                    int nIV = sBody.IndexOf(SOH + "58=", StringComparison.Ordinal) + 4;
                    byte[] abIV = Convert.FromBase64String(sBody.Substring(nIV, sBody.IndexOf(SOH, nIV) - nIV));
                    int nData = sBody.IndexOf(SOH + "9757=", StringComparison.Ordinal) + 6;
                    using (Aes oAES = Aes.Create())
                    using (ICryptoTransform oDecryptor = oAES.CreateDecryptor(mabAESKey, abIV))
                        abMessage = oDecryptor.TransformFinalBlock(abBody, nData, abBody.Length - nData - 1);
                }
                else
                    abMessage = Encoding.ASCII.GetBytes(sBegin + SOH + sLength + SOH).Concat(abBody).Concat(abTrailer).ToArray();
                var oFields = new Dictionary<string, string>();
                foreach (string sField in Encoding.ASCII.GetString(abMessage).Split(SOH))
                {
                    int nEqual = sField.IndexOf('=');
                    if (nEqual > 0 && !oFields.ContainsKey(sField.Substring(0, nEqual))) oFields.Add(sField.Substring(0, nEqual), sField.Substring(nEqual + 1));
                }
                return oFields;
            }

            string ReadField()
            {
                var oField = new StringBuilder();
                int nByte;
                while ((nByte = moStream.ReadByte()) != SOH)
                {
                    if (nByte < 0) return null;
                    oField.Append((char)nByte);
                }
                return oField.ToString();
            }

            byte[] ReadBytes(int nCount)
            {
                byte[] abData = new byte[nCount];
                for (int nRead = 0, n; nRead < nCount; nRead += n)
                    if ((n = moStream.Read(abData, nRead, nCount - nRead)) <= 0) throw new IOException("The client closed the connection.");
                return abData;
            }

            static string Get(Dictionary<string, string> oMsg, string sTag) => oMsg.TryGetValue(sTag, out string s) ? s : "";

            bool Handle(Dictionary<string, string> oMsg)
            {
                switch (Get(oMsg, "35"))
                {
                    case "0": Send("0", ""); break;
                    case "1": Send("0", "112=" + Get(oMsg, "112") + SOH); break;
                    case "5": Send("5", ""); return false;
                    case "C": EMail(oMsg); break;
                    case "A": Logon(oMsg); break;
                    case "D": NewOrder(oMsg); break;
                    case "F": Cancel(oMsg); break;
                    case "G": Replace(oMsg); break;
                }
                return true;
            }

            void EMail(Dictionary<string, string> oMsg)
            {
                string sSubject = Get(oMsg, "147"), sReply = "";
                if (sSubject == "Encryption")
                {
                    moRSA = new RSACryptoServiceProvider(1024);
                    sReply = "RSA:" + Convert.ToBase64String(moRSA.ExportCspBlob(false));
                }
                else if (sSubject == "EncryptionKey")
                {
                    // "AES256:" and the AES key, RSA (OAEP) encrypted with the key sent above.
                    string sKey = Get(oMsg, "58");
                    mabAESKey = moRSA.Decrypt(Convert.FromBase64String(sKey.Substring(sKey.IndexOf(':') + 1)), true);
                }
                else if (!sSubject.Equals("WELRITEC easy to borrow list", StringComparison.OrdinalIgnoreCase))
                    return;
                Send("C", "94=0" + SOH + "164=" + Get(oMsg, "164") + SOH + "147=Re: " + sSubject + SOH + "58=" + sReply + SOH);
            }

            void Logon(Dictionary<string, string> oMsg)
            {
                string sLogon = "108=" + Get(oMsg, "108") + SOH + "141=N" + SOH + "98=0" + SOH;
                if (mabAESKey == null)
                {
                    // The gateway probe: the trader's session is to be opened here.
                    Send("A", sLogon + "9757=4;GATEWAY;True;" + moServer.msHost + ";" + moServer.Port + ";" + SOH);
                    return;
                }
                if (Get(oMsg, "9753") != moServer.msUser || !PasswordMatches(Get(oMsg, "9754")))
                {
                    Send("3", "58=Invalid trader login." + SOH + "380=0" + SOH);
                    return;
                }
                Send("A", sLogon);
                Send("Xa", "9757=US-CS=SMART,NYSE;US-OPT=SMART;US-FUT=SMART" + SOH);
                // The account record: ACCOUNT, office, rep, correspondent, number, 2 empty, currency,
                // position value, cash, 5 more, buying powers, equity, 4 more, buying powers,
                // multipliers, realized values, cost basis, short value; no positions after ChrW(2).
                string sCash = moServer.mdCash.ToString(System.Globalization.CultureInfo.InvariantCulture);
                string sAccount = "ACCOUNT;0;0;0;" + moServer.msAccount + ";;;USD;0;" + sCash + ";0;0;0;0;0;" + sCash + ";" + sCash + ";0;0;0;0;" +
                                  sCash + ";" + sCash + ";" + sCash + ";4;2;0;0;0;0;" + '\u0002';
                Send("Xb", "9757=" + sAccount + SOH);
            }

            bool PasswordMatches(string sHash)
            {
                byte[] abExpected;
                using (SHA512 oSHA = SHA512.Create()) abExpected = oSHA.ComputeHash(Encoding.Unicode.GetBytes(moServer.msPassword));
                byte[] abGiven = sHash.StartsWith("RSA:", StringComparison.Ordinal) ? moRSA.Decrypt(Convert.FromBase64String(sHash.Substring(4)), true) : Convert.FromBase64String(sHash);
                return abGiven.SequenceEqual(abExpected);
            }

            void NewOrder(Dictionary<string, string> oMsg)
            {
                string sAccount = Get(oMsg, "1");
                if (!sAccount.Equals(moServer.msAccount, StringComparison.OrdinalIgnoreCase))
                {
                    Send("8", Report(oMsg, Get(oMsg, "11"), "", "8", "8", 0) + "58=Unknown account " + sAccount + "." + SOH);
                    return;
                }
                string sBrokerID = "N" + Interlocked.Increment(ref moServer.mnOrderID);
                lock (moServer.moLock)
                {
                    if (!moServer.WorkingOrders.ContainsKey(sAccount)) moServer.WorkingOrders.Add(sAccount, new Dictionary<string, string>());
                    moServer.WorkingOrders[sAccount][Get(oMsg, "11")] = sBrokerID;
                }
                Send("8", Report(oMsg, Get(oMsg, "11"), sBrokerID, "A", "0", int.Parse(Get(oMsg, "38"))));
            }

            void Cancel(Dictionary<string, string> oMsg)
            {
                string sAccount = Get(oMsg, "1"), sOrigID = Get(oMsg, "41"), sBrokerID = null;
                lock (moServer.moLock)
                    if (moServer.WorkingOrders.TryGetValue(sAccount, out var oOrders) && oOrders.TryGetValue(sOrigID, out sBrokerID)) oOrders.Remove(sOrigID);
                if (sBrokerID == null)
                    Send("9", "1=" + sAccount + SOH + "11=" + Get(oMsg, "11") + SOH + "41=" + sOrigID + SOH + "39=8" + SOH + "434=1" + SOH + "58=Unknown order." + SOH);
                else
                    Send("8", Report(oMsg, Get(oMsg, "11"), sBrokerID, "2", "4", 0) + "41=" + sOrigID + SOH);
            }

            /// <summary>A working order replaced: it goes on under the new client ID, acknowledged again.</summary>
            void Replace(Dictionary<string, string> oMsg)
            {
                string sAccount = Get(oMsg, "1"), sOrigID = Get(oMsg, "41"), sBrokerID = null;
                lock (moServer.moLock)
                    if (moServer.WorkingOrders.TryGetValue(sAccount, out var oOrders) && oOrders.TryGetValue(sOrigID, out sBrokerID))
                    {
                        oOrders.Remove(sOrigID);
                        oOrders[Get(oMsg, "11")] = sBrokerID;
                    }
                if (sBrokerID == null)
                    Send("9", "1=" + sAccount + SOH + "11=" + Get(oMsg, "11") + SOH + "41=" + sOrigID + SOH + "39=8" + SOH + "434=2" + SOH + "58=Unknown order." + SOH);
                else
                    Send("8", Report(oMsg, Get(oMsg, "11"), sBrokerID, "A", "5", int.Parse(Get(oMsg, "38"))) + "41=" + sOrigID + SOH);
            }

            /// <summary>An execution report's fields: the order's status (39, in the client's codes) and event (150), nothing filled.</summary>
            static string Report(Dictionary<string, string> oMsg, string sOrderID, string sBrokerID, string sStatus, string sExecType, int nLeaves) =>
                "1=" + Get(oMsg, "1") + SOH + "11=" + sOrderID + SOH + "37=" + sBrokerID + SOH + "17=" + Guid.NewGuid().ToString("N") + SOH + "20=0" + SOH +
                "39=" + sStatus + SOH + "150=" + sExecType + SOH + "54=" + Get(oMsg, "54") + SOH + "55=" + Get(oMsg, "55") + SOH + "38=" + Get(oMsg, "38") + SOH +
                "32=0" + SOH + "151=" + nLeaves + SOH + "14=0" + SOH + "6=0" + SOH + "60=" + DateTime.UtcNow.ToString("yyyyMMdd-HH:mm:ss") + SOH;

            void Send(string sType, string sBody)
            {
                lock (this)
                {
                    string sMessage = "35=" + sType + SOH + "34=" + mnSendSeq++ + SOH + "49=SERVER" + SOH + "56=CLIENT" + SOH + "52=" + DateTime.UtcNow.ToString("yyyyMMdd-HH:mm:ss") + SOH + sBody;
                    sMessage = "8=FIX.4.2" + SOH + "9=" + sMessage.Length + SOH + sMessage;
                    int nSum = Encoding.ASCII.GetBytes(sMessage).Sum(b => b) % 256;
                    byte[] abMessage = Encoding.ASCII.GetBytes(sMessage + "10=" + nSum.ToString("000") + SOH);
                    moStream.Write(abMessage, 0, abMessage.Length);
                }
            }
        }

        public static void Main(string[] asArgs)
        {
            var oSettings = ConfigurationManager.AppSettings;
            var oServer = new FixAcceptor(oSettings["ListenHost"] ?? "127.0.0.1", int.Parse(oSettings["Port"] ?? "7720"), oSettings["User"], oSettings["Password"], oSettings["Account"],
                                          double.Parse(oSettings["Cash"] ?? "0", System.Globalization.CultureInfo.InvariantCulture));
            oServer.Start();
            Console.WriteLine("FIX acceptor listening on " + (oSettings["ListenHost"] ?? "127.0.0.1") + ":" + oServer.Port);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
