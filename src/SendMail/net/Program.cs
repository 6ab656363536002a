/*
 * Sends one mail message from the command line. It prints a usage banner to standard error, parses
 * the options into local settings and a MailAddressGroup, and checks that a server, a sender and a
 * subject are present. It then reads the whole body from standard input and sends it through
 * SmtpClient. The detected runtime level picks both the charset and the MessageMode handed to
 * CommonMailFunction.SetMailMessage, and attachments and sending happen only when that call
 * returns an empty result. Main's return value is the exit code: 0 on success, 1 or 2 for
 * recipient or certificate failures, and 247 to 253 for missing input or other errors.
 */
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Net;
using System.IO;
using System.Reflection;
using System.Net.Mail;
using System.Net.Mime;
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using jp.dip.rocketeer.Common;

namespace sendmail.net
{
    class Program
    {
        static int Main(string[] args)
        {
            // Stays 0 unless exactly one failure branch below assigns a code; no later step
            // overwrites it.
            int errcode = 0;
            Encoding charset = null;
            FileVersionInfo fvi = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            string ConsoleName = Assembly.GetEntryAssembly().Location;
            // Keeps only the text after the last backslash, so the banner shows the executable's
            // file name; a path with no backslash is kept whole.
            string[] tmpConsoleNames = ConsoleName.Split(new char[] { '\\' });
            ConsoleName = tmpConsoleNames[tmpConsoleNames.Length - 1];
            int frameworkVersion = 0;
            // frameworkVersion ends as 0 for a runtime whose version string does not start with
            // "v4", 1 for a v4 runtime, and 2 when IsNet45OrNewer also returns true; the charset,
            // Reply-To and MessageMode choices below all branch on it.
            if (RuntimeEnvironment.GetSystemVersion().ToLower().Substring(0, 2).Equals("v4"))
            {
                frameworkVersion = 1;
                if (CommonMailFunction.IsNet45OrNewer())
                {
                    frameworkVersion = 2;
                }
            }

            // The banner and usage text go to standard error on every run, even with valid
            // options, so standard output carries only the progress lines written later.
            Console.Error.WriteLine(ConsoleName + " ver " + fvi.FileVersion);
            Console.Error.WriteLine("                            created by maker@mailtool.example\n");
            Console.Error.WriteLine("usage : " + ConsoleName + " <<option>>");
            Console.Error.WriteLine(" Mail Body is Standard Input.\n");
            Console.Error.WriteLine(" OPTIONS");
            Console.Error.WriteLine("   -SmtpServer <<SMTP Server Address>> (must)");
            Console.Error.WriteLine("   -SmtpServerPort <<SMTP Server Port>> (Default:25)");
            Console.Error.WriteLine("   -Subject <<Subject>> (must)");
            Console.Error.WriteLine("   -Fromaddress <<From Mail Address>> (must)");
            Console.Error.WriteLine("   -ToAddress   <<To Mail Address>>");
            Console.Error.WriteLine("   -CcAddress   <<Cc Mail Address>>");
            Console.Error.WriteLine("   -BccAddress  <<Bcc Mail Address>>");
            Console.Error.WriteLine("   -ReplyToAddress  <<ReplyTo Mail Address>>");
            Console.Error.WriteLine("   -ToList  <<To Mail Address List File>>");
            Console.Error.WriteLine("   -CcList  <<Cc Mail Address List File>>");
            Console.Error.WriteLine("   -BccList <<Bcc Mail Address List File>>");
            Console.Error.WriteLine("   -AttachFile <<Attach File>>");
            Console.Error.WriteLine("   -CharSet <<Character Set>>");
            Console.Error.WriteLine("   -User <<username>>");
            Console.Error.WriteLine("   -Pass <<password>>");
            Console.Error.WriteLine("   -SSL");
            Console.Error.WriteLine("   -CheckCert");
            Console.Error.WriteLine("   -CertFile <ClientCertFile>>");
            Console.Error.WriteLine("   -CertPassword  <ClientCertPassword>>");
            Console.Error.WriteLine("   -OldMode {only .NET4.5 ... Old MailFormat (if set charset this option need)}");

            //CertPassword
            bool checkCertFlag = false;
            string certFileName = null;
            string certPassword = null;

            //Subject
            string sSubject = null;

            //SMTPServer + port
            string SMTPServer = null;
            // port_def (0) marks "no port given"; it is replaced by 25 or 587 after validation, so
            // an explicit "-SmtpServerPort 0" also falls back to that default.
            ushort port_def = 0;
            ushort port_Mail = 25;
            ushort port_SSL = 587;
            ushort port = port_def;

            //AttachFile
            string AttachFile = "";

            //Mail Address
            MailAddressGroup MailAddress = new MailAddressGroup();

            //SMTP Auth
            string SMTPUser = null;
            string SMTPPassword = null;

            //Encode Chars
            string iso = "iso-2022-jp";
            string utf = "utf-8";
            string charsetName = null;
            //old Message
            bool oldFlag = false;
            //enable SSL
            bool enableSSL = false;

            int Max = args.Length;
            // Options are matched case-insensitively, and unknown tokens hit the default case and
            // are skipped; a value-taking option consumes the next token whatever it looks like,
            // so "-Subject -SSL" sets the subject to "-SSL" and does not enable SSL.
            for (int i = 0; i < Max; i++)
            {
                switch (args[i].ToLower())
                {
                    case "-charset":
                        // The name is only stored here; it is checked by Encoding.GetEncoding
                        // after validation.
                        GetArgs(ref charsetName, ref i, Max, args, false);
                        break;
                    case "-subject":
                        GetArgs(ref sSubject, ref i, Max, args, false);
                        // When -Subject is the last argument GetArgs leaves sSubject null, so this
                        // break skips the trim and the null check below later reports exit code
                        // 251.
                        if (CommonFunction.IsStringNull(sSubject))
                        {
                            break;
                        }
                        sSubject = CommonMailFunction.SplitCrLf(sSubject.Trim());
                        break;
                    case "-smtpserver":
                        GetArgs(ref SMTPServer, ref i, Max, args, false);
                        break;
                    case "-smtpserverport":
                        // sNum starts empty so that a -SmtpServerPort given as the last argument
                        // still leaves a string to test.
                        string sNum = "";
                        GetArgs(ref sNum, ref i, Max, args, false);
                        if (CommonFunction.IsStringNull(sNum))
                        {
                            break;
                        }
                        // UInt16.Parse throws for text ("abc") or values out of range ("70000",
                        // "-1"); each case resets port to port_def, so the default port is used
                        // later.
                        try
                        {
                            port = UInt16.Parse(sNum);
                        }
                        catch
                        {
                            port = port_def;
                        }
                        break;
                    case "-fromaddress":
                        // Each address option starts from an empty local, so a missing value
                        // passes "" rather than null to the MailAddressGroup setter.
                        string sFromaddress = "";
                        GetArgs(ref sFromaddress, ref i, Max, args, false);
                        MailAddress.SetFromAddress(sFromaddress);
                        break;
                    case "-toaddress":
                        string sToaddress = "";
                        GetArgs(ref sToaddress, ref i, Max, args, false);
                        MailAddress.SetToAddress(sToaddress);
                        break;
                    case "-ccaddress":
                        string sCcaddress = "";
                        GetArgs(ref sCcaddress, ref i, Max, args, false);
                        MailAddress.SetCcAddress(sCcaddress);
                        break;
                    case "-bccaddress":
                        string sBccaddress = "";
                        GetArgs(ref sBccaddress, ref i, Max, args, false);
                        MailAddress.SetBccAddress(sBccaddress);
                        break;
                    case "-replytoaddress":
                        string sReplytoaddress = "";
                        GetArgs(ref sReplytoaddress, ref i, Max, args, false);
                        MailAddress.SetReplyToAddress(sReplytoaddress);
                        break;
                    case "-tolist":
                        string sToaddresslist = "";
                        GetArgs(ref sToaddresslist, ref i, Max, args, false);
                        MailAddress.SetToAddressFromFile(sToaddresslist);
                        break;
                    case "-cclist":
                        string sCcaddresslist = "";
                        GetArgs(ref sCcaddresslist, ref i, Max, args, false);
                        MailAddress.SetCcAddressFromFile(sCcaddresslist);
                        break;
                    case "-bcclist":
                        string sBccaddresslist = "";
                        GetArgs(ref sBccaddresslist, ref i, Max, args, false);
                        MailAddress.SetBccAddressFromFile(sBccaddresslist);
                        break;
                    case "-attachfile":
                        // IsAdd is true only here: each -AttachFile appends "\n" plus its value,
                        // so "-AttachFile a.txt -AttachFile b.pdf" builds "\na.txt\nb.pdf", which
                        // is split on newlines later, with the empty first entry skipped.
                        GetArgs(ref AttachFile, ref i, Max, args, true);
                        break;
                    case "-user":
                        GetArgs(ref SMTPUser, ref i, Max, args, false);
                        break;
                    case "-pass":
                        GetArgs(ref SMTPPassword, ref i, Max, args, false);
                        break;
                    case "-certfile":
                        GetArgs(ref certFileName, ref i, Max, args, false);
                        break;
                    case "-certpassword":
                        GetArgs(ref certPassword, ref i, Max, args, false);
                        break;
                    // The flag options take no value, so GetArgs is not called and i is not
                    // advanced past a following token.
                    case "-ssl":
                        enableSSL = true;
                        break;
                    case "-oldmode":
                        oldFlag = true;
                        break;
                    case "-checkcert":
                        checkCertFlag = true;
                        break;
                    default:
                        break;
                }
            }

            // The required settings are checked in this order and only the first missing one is
            // reported, with exit codes 253, 252 and 251.
            if (SMTPServer == null) // 必須サーバ名はある？
            {
                Console.Error.WriteLine("Error: No Set MailServer");
                errcode = 253;
            }
            else if (MailAddress.FromAddress == null) // fromはNULLじゃない？
            {
                Console.Error.WriteLine("Error: No Set FromMailAddress");
                errcode = 252;
            }
            else if (sSubject == null)// subject NULL
            {
                Console.Error.WriteLine("Error: No Set Subject");
                errcode = 251;
            }
            else
            {
                //DEFAULTポートなら
                if (port == port_def)
                {
                    // user定義されているならKerios matサーバと判定して587にする
                    // SEND mailサーバと判定して２５にする
                    if (CommonFunction.IsStringNull(SMTPUser))
                    {
                        port = port_Mail;
                    }
                    else
                    {
                        port = port_SSL;
                    }
                }
                MailMessage sendMSG = new MailMessage();
                MailAddress.SetMailAddressToMailMessage(sendMSG);

                // MailMessage.ReplyToList only exists from .NET 4.0 on, so Reply-To addresses are
                // copied only when a v4 runtime was detected.
                if (0 < frameworkVersion)
                {
                    MailAddressGroup.MailListCopy(MailAddress.ReplyToAddresses, sendMSG.ReplyToList);
                }
                Console.WriteLine("\nset from " + sendMSG.From.ToString());
                // A missing charset, or a name Encoding.GetEncoding rejects by throwing, falls
                // back to iso-2022-jp, so charset is never null after this block.
                if (CommonFunction.IsStringNull(charsetName))
                {
                    charsetName = iso;
                    charset = Encoding.GetEncoding(charsetName);
                }
                else
                {
                    try
                    {
                        charset = Encoding.GetEncoding(charsetName);
                    }
                    catch
                    {
                        charsetName = iso;
                        charset = Encoding.GetEncoding(charsetName);
                    }
                }
                //4.5以上で-oldmodeしていなければUTF-8に変更 (2014-03-02)
                if (frameworkVersion == 2 && !oldFlag)
                {
                    // This overrides whatever the block above chose: "-CharSet shift_jis" on a
                    // 4.5-level runtime still sends utf-8 unless -OldMode is also given.
                    charsetName = utf;
                    charset = Encoding.GetEncoding(charsetName);
                }
                Console.WriteLine("set Mail CharSet = " + charsetName);

                Console.WriteLine("set subject " + sSubject);
                // 内容をすべて取得
                string bodyString = "";
                // ReadToEnd blocks until standard input reaches end of input, so the caller must
                // pipe or redirect a body that terminates.
                TextReader tr = Console.In;
                bodyString = tr.ReadToEnd();
                tr.Close();

                //出力方法決定
                int MessageMode = 0;
                // Maps frameworkVersion to a mode: 0 to 1, 1 to 2, and 2 to 4, or to 3 with
                // -OldMode; the default case, which would leave 0, cannot occur with the values
                // set above.
                switch (frameworkVersion)
                {
                    case 0:
                        MessageMode = 1;
                        break;
                    case 1:
                        MessageMode = 2;
                        break;
                    case 2:
                        MessageMode = 4;
                        if (oldFlag)
                        {
                            MessageMode = 3;
                        }
                        break;
                    default:
                        break;
                }

                //本文が空じゃないなら
                if (CommonFunction.IsStringNull(bodyString) == false)
                {

                    // The same encoding is passed for both encoding parameters; an empty or null
                    // return means the message was filled in, and any other text is an error
                    // description.
                    string bodyStringSetRet = CommonMailFunction.SetMailMessage(sendMSG, sSubject, charset, bodyString, charset, MessageMode);
                    if (CommonFunction.IsStringNull(bodyStringSetRet))
                    {
                        //添付ファイル設定
                        if (!(AttachFile == null || AttachFile == string.Empty || AttachFile.Length <= 0))
                        {
                            // Entries are trimmed and empty ones skipped; a path that does not
                            // exist is reported and skipped without failing the send.
                            string[] AttachFiles = AttachFile.Split(new char[] { '\n' });
                            int AttachSize = AttachFiles.Length;
                            for (int i = 0; i < AttachSize; i++)
                            {
                                AttachFiles[i] = AttachFiles[i].Trim();
                                if (0 < AttachFiles[i].Length)
                                {
                                    if (File.Exists(AttachFiles[i]))
                                    {
                                        //BASE64
                                        Attachment attachment = new Attachment(AttachFiles[i]);
                                        // Every attachment is forced to Base64 transfer encoding
                                        // whatever its content.
                                        attachment.TransferEncoding = TransferEncoding.Base64;
                                        sendMSG.Attachments.Add(attachment);
                                        Console.WriteLine("AttachFile: " + AttachFiles[i]);
                                    }
                                    else
                                    {
                                        Console.WriteLine("AttachFile not found : " + AttachFiles[i]);
                                    }
                                }
                            }
                        }



                        // smtp送信
                        // マルチパートな場合添付の可能性あり
                        try
                        {
                            // Everything from client creation to Send sits in one try, so
                            // certificate loading, handshake and SMTP failures all end in one of
                            // the catches below with their own exit code.
                            SmtpClient smtpCL = new SmtpClient(SMTPServer, port);

                            // Credentials are set only when -User was given; a -Pass without -User
                            // is ignored, and -User without -Pass passes a null password.
                            if (SMTPUser != null)
                            {
                                Console.WriteLine("set user=" + SMTPUser + " & password=********");
                                //ICredentialsByHostクラスを実装したオブジェクトを作成
                                ICredentialsByHost credential =
                                    new NetworkCredential(SMTPUser, SMTPPassword);
                                //SmtpClientにクレデンシャルを設定
                                smtpCL.Credentials = credential;
                            }

                            Console.Write("set host " + SMTPServer + ":");
                            Console.WriteLine(port);
                            // SSL で送信を行なうか
                            if (enableSSL)
                            {
                                smtpCL.EnableSsl = enableSSL;
                                Console.WriteLine("SMTP over SSL");
                                if(certFileName != null)
                                {
                                    if (File.Exists(certFileName))
                                    {
                                        // A certificate that cannot be loaded is printed and
                                        // skipped, and sending continues without a client
                                        // certificate.
                                        try
                                        {
                                            X509Certificate2 cert = new X509Certificate2(certFileName, certPassword);
                                            smtpCL.ClientCertificates.Add(cert);
                                        }
                                        catch (Exception ex)
                                        {
                                            Console.WriteLine(ex.ToString());
                                        }
                                    }
                                    else
                                    {
                                        Console.WriteLine("no Cert File (" + certFileName + ")");
                                    }
                                }

                                // Without -CheckCert the process-wide ServicePointManager callback
                                // is replaced by RemoteCertificateValidationCallbackNone, so the
                                // server's certificate is accepted regardless of policy errors;
                                // with it the default validation applies.
                                if (checkCertFlag)
                                {
                                    Console.WriteLine("Valid Check Cert");
                                }
                                else
                                {
                                    Console.WriteLine("No Check Cert");
                                    ServicePointManager.ServerCertificateValidationCallback =
                                    new RemoteCertificateValidationCallback(RemoteCertificateValidationCallbackNone);
                                }
                            }
                            // "Sending..." has no newline so that the "done" written in finally
                            // completes the same output line.
                            Console.Write("Sending...");
                            smtpCL.Send(sendMSG);
                        }
                        catch (System.Security.Authentication.AuthenticationException err)
                        {
                            err.ToString(); //Error: The SSL connection could not be established, see inner exception.
                            // A failed TLS handshake, such as a rejected server certificate while
                            // -CheckCert is set, ends with exit code 2.
                            Console.WriteLine("Server Certifocation inValid Error");
                            errcode = 2;
                        }
                        catch (SmtpFailedRecipientsException smtpFailError)
                        {
                            // Only the recipient carried by the exception is printed, with exit
                            // code 1.
                            Console.WriteLine("Mail Send Error: " + smtpFailError.FailedRecipient);
                            errcode = 1;
                        }
                        catch (SmtpException exMailException)
                        {
                            // Other SMTP-level failures print the full exception and exit with
                            // 250; anything else falls to the general catch with 248.
                            Console.WriteLine(exMailException.ToString());
                            errcode = 250;
                        }
                        catch (Exception ex)
                        {
                            Console.WriteLine(ex.ToString());
                            errcode = 248;
                        }
                        finally
                        {
                            // Runs after both success and failure, so "done" does not by itself
                            // mean the message was delivered; the exit code tells that.
                            Console.WriteLine("done");
                        }
                    }
                    //Create Body Messageが失敗(もしくはPatternが一致しない)
                    else
                    {
                        // Exit code 247 covers a non-empty result from SetMailMessage; nothing is
                        // attached or sent in that case.
                        Console.WriteLine("ERORR: " + bodyStringSetRet);
                        errcode = 247;
                    }
                }
                else
                {
                    //bodyが無いので終了
                    Console.WriteLine("Mail Body(ConsoleIN) is Nothing");
                    errcode = 249;
                }
            }
            return errcode;
        }

        /// <summary>
        /// Matches the RemoteCertificateValidationCallback signature and returns true without
        /// looking at sslPolicyErrors, so any server certificate passes the handshake once it is
        /// installed.
        /// </summary>
        private static bool RemoteCertificateValidationCallbackNone
                            (object sender,
                              X509Certificate certificate,
                              X509Chain chain,
                            SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }
        /// <summary>
        /// Advances i onto the option's value so the main loop's own increment moves past it; on
        /// the last argument i becomes iMax and iStr is left unchanged, for example args
        /// ["-Subject"] ends the loop with sSubject still null. With IsAdd the value is appended
        /// after a newline instead of replacing iStr.
        /// </summary>
        static private void GetArgs(ref string iStr, ref int i, int iMax, string[] args, bool IsAdd)
        {
            i = i + 1;
            if (i < iMax)
            {
                if (IsAdd)
                {
                    iStr = iStr + "\n" + args[i];
                }
                else
                {
                    iStr = args[i];
                }
            }
        }
    }
}
