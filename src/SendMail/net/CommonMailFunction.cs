using System;
using System.Net.Mail;
using System.Text;

namespace jp.dip.rocketeer.Common
{
    public static class CommonMailFunction
    {
        /// <summary>Whether the running framework is 4.5 or newer: ReflectionContext came with 4.5.</summary>
        public static bool IsNet45OrNewer()
        {
            return Type.GetType("System.Reflection.ReflectionContext", false) != null;
        }

        /// <summary>The subject with its line breaks taken out: MailMessage refuses CR and LF there.</summary>
        public static string SplitCrLf(string subject)
        {
            return subject.Replace("\r", "").Replace("\n", "");
        }

        /// <summary>
        /// Sets subject and body. Mode 4 hands both to the framework in the encodings given;
        /// modes 1 to 3 (older frameworks, -OldMode) write the subject as an encoded word and the
        /// body in the charset given. Returns "" on success, else the error text.
        /// </summary>
        public static string SetMailMessage(MailMessage message, string subject, Encoding subjectEncoding, string body, Encoding bodyEncoding, int mode)
        {
            try
            {
                switch (mode)
                {
                    case 1:
                    case 2:
                    case 3:
                        Encoding header = Encoding.GetEncoding(subjectEncoding.HeaderName);
                        message.Subject = "=?" + header.HeaderName + "?B?" + Convert.ToBase64String(header.GetBytes(subject)) + "?=";
                        break;
                    case 4:
                        message.Subject = subject;
                        message.SubjectEncoding = subjectEncoding;
                        break;
                    default:
                        return "unknown message mode " + mode;
                }
                message.Body = body;
                message.BodyEncoding = bodyEncoding;
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
