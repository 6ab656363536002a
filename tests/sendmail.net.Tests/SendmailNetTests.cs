/*
 * Runs the built sendmail.net.exe under mono with its options and a body piped in, and checks what
 * it sends or the exit code it returns. SmtpListener accepts one SMTP session on loopback and
 * keeps every line; Message() cuts the DATA part out of that text and parses it with MimeKit. Each
 * test starts its listener before Run, because the program connects during the run and Received()
 * blocks until the session ends.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using MimeKit;
using Xunit;

namespace sendmail.net.Tests
{
    /// <summary>Runs sendmail.net.exe as its users do: mono, options, the body on standard input.</summary>
    public class SendmailNetTests
    {
        /// <summary>
        /// Latin-1 maps each byte to one char and back, so the SMTP text keeps the exact bytes
        /// sent, whatever charset the mail uses.
        /// </summary>
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private static int Run(string body, params string[] args)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sendmail.net.exe");
            // Each argument is quoted, so an empty value such as -SmtpServer "" still reaches the
            // program as its own argument.
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            using (Process p = Process.Start(info))
            {
                // Both output streams are read before the body is written, so neither pipe can
                // fill and block the child while the test waits on it.
                Task<string> output = p.StandardOutput.ReadToEndAsync();
                Task<string> error = p.StandardError.ReadToEndAsync();
                // The body goes in as UTF-8 bytes, as a terminal hands it on.
                byte[] bytes = Encoding.UTF8.GetBytes(body);
                p.StandardInput.BaseStream.Write(bytes, 0, bytes.Length);
                // Closing standard input is the end of the body the program reads.
                p.StandardInput.Close();
                p.WaitForExit();
                Task.WaitAll(output, error);
                return p.ExitCode;
            }
        }

        /// <summary>
        /// A few lines of SMTP server: one session on 127.0.0.1, every line it was sent kept, on a free
        /// port from 20000 up.
        /// </summary>
        private sealed class SmtpListener : IDisposable
        {
            private readonly TcpListener listener;
            private readonly Task<string> session;
            public readonly int Port;

            public SmtpListener()
            {
                // Starts at a random port from 20000 to 29999 and steps up until Start succeeds,
                // so parallel runs don't collide.
                for (Port = 20000 + new Random().Next(10000); ; Port++)
                {
                    listener = new TcpListener(IPAddress.Loopback, Port);
                    try { listener.Start(); break; }
                    catch (SocketException) { }
                }
                // The session runs in the background while Run drives the program.
                session = Task.Run(() => Serve());
            }

            /// <summary>
            /// Blocks until Serve returns, after QUIT or a closed connection.
            /// </summary>
            public string Received() { return session.Result; }

            public MimeMessage Message()
            {
                string all = Received();
                // 6 is the length of "DATA\r\n", so the text starts on the line after the DATA
                // command.
                int start = all.IndexOf("DATA\r\n") + 6;
                // The last "\r\n.\r\n" is the end-of-data mark; the slice stops before it.
                string data = all.Substring(start, all.LastIndexOf("\r\n.\r\n") - start);
                return MimeMessage.Load(new MemoryStream(Latin1.GetBytes(data)));
            }

            private string Serve()
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    StreamReader reader = new StreamReader(client.GetStream(), Latin1);
                    StreamWriter writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
                    StringBuilder received = new StringBuilder();
                    bool inData = false;
                    // The greeting goes first, since an SMTP client waits for it before sending
                    // anything.
                    writer.WriteLine("220 localhost");
                    for (string line; (line = reader.ReadLine()) != null;)
                    {
                        // ReadLine drops the line ends, so CRLF is put back to keep the SMTP text
                        // whole.
                        received.Append(line + "\r\n");
                        if (inData)
                        {
                            // A lone dot ends the data; lines before it get no reply.
                            if (line == ".") { inData = false; writer.WriteLine("250 OK"); }
                        }
                        else if (line.ToUpper().StartsWith("DATA")) { inData = true; writer.WriteLine("354 go on"); }
                        else if (line.ToUpper().StartsWith("QUIT")) { writer.WriteLine("221 bye"); break; }
                        else { writer.WriteLine("250 OK"); }
                    }
                    return received.ToString();
                }
            }

            public void Dispose() { listener.Stop(); }
        }

        [Fact]
        public void DeliversToEveryAddressWithSubjectUtf8BodyAndAttachment()
        {
            string ccList = Path.GetTempFileName();
            // The blank line is skipped when the file is read, so only two Cc addresses come
            // through, in file order.
            File.WriteAllLines(ccList, new[] { "cc1@example.com", "", "cc2@example.com" });
            string attachment = Path.GetTempFileName();
            File.WriteAllText(attachment, "contenuto allegato");
            using (SmtpListener server = new SmtpListener())
            {
                Assert.Equal(0, Run("Caffè, 日本語\n", "-SmtpServer", "127.0.0.1", "-SmtpServerPort", server.Port.ToString(),
                    "-Subject", "Prova è", "-Fromaddress", "from@example.com", "-ToAddress", "to@example.com", "-CcList", ccList,
                    "-BccAddress", "bcc@example.com", "-ReplyToAddress", "reply@example.com", "-AttachFile", attachment));

                foreach (string a in new[] { "to", "cc1", "cc2", "bcc" })
                {
                    // Bcc shows up only as a recipient in the envelope, never in the headers, so
                    // it is checked here and not on the parsed message.
                    Assert.Contains("RCPT TO:<" + a + "@example.com>", server.Received());
                }
                MimeMessage m = server.Message();
                Assert.Equal("from@example.com", m.From.Mailboxes.Single().Address);
                Assert.Equal(new[] { "cc1@example.com", "cc2@example.com" }, m.Cc.Mailboxes.Select(x => x.Address));
                Assert.Equal("reply@example.com", m.ReplyTo.Mailboxes.Single().Address);
                Assert.Equal("Prova è", m.Subject);
                // The attachment may also parse as a TextPart, so the body is the first text part
                // that is not an attachment.
                TextPart text = m.BodyParts.OfType<TextPart>().First(p => !p.IsAttachment);
                Assert.Equal("utf-8", text.ContentType.Charset);
                // Mono writes UTF-8's byte order mark before the text, and a line break after it.
                Assert.Equal("Caffè, 日本語", text.Text.Trim('\uFEFF', '\r', '\n'));
                MemoryStream content = new MemoryStream();
                m.Attachments.OfType<MimePart>().Single().Content.DecodeTo(content);
                Assert.Equal("contenuto allegato", Encoding.UTF8.GetString(content.ToArray()));
            }
        }

        [Fact]
        public void OldModeSendsInTheCharsetGiven()
        {
            using (SmtpListener server = new SmtpListener())
            {
                Assert.Equal(0, Run("こんにちは\n", "-SmtpServer", "127.0.0.1", "-SmtpServerPort", server.Port.ToString(), "-Subject", "件名",
                    "-Fromaddress", "from@example.com", "-ToAddress", "to@example.com", "-OldMode", "-CharSet", "iso-2022-jp"));

                // With -OldMode the subject is written as a base64 encoded word in the charset
                // given; MimeKit decodes it back for the check below.
                Assert.Contains("Subject: =?iso-2022-jp?B?", server.Received());
                MimeMessage m = server.Message();
                Assert.Equal("件名", m.Subject);
                Assert.Equal("iso-2022-jp", ((TextPart)m.Body).ContentType.Charset);
                Assert.Equal("こんにちは", m.TextBody.TrimEnd());
            }
        }

        [Fact]
        public void MissingOptionBodyOrFailedSendExitsWithItsCode()
        {
            // No -SmtpServer gives 253.
            Assert.Equal(253, Run("body", "-Subject", "s", "-Fromaddress", "from@example.com"));
            // An address that doesn't parse leaves From unset, which gives 252.
            Assert.Equal(252, Run("body", "-SmtpServer", "127.0.0.1", "-Subject", "s", "-Fromaddress", "not an address"));
            // No -Subject gives 251.
            Assert.Equal(251, Run("body", "-SmtpServer", "127.0.0.1", "-Fromaddress", "from@example.com"));
            // An empty body gives 249.
            Assert.Equal(249, Run("", "-SmtpServer", "127.0.0.1", "-Subject", "s", "-Fromaddress", "from@example.com"));
            // An empty server name passes the check above and fails only in the send.
            Assert.Equal(248, Run("body", "-SmtpServer", "", "-Subject", "s", "-Fromaddress", "from@example.com", "-ToAddress", "to@example.com"));
        }
    }
}
