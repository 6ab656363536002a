using System;
using System.IO;
using System.Net.Mail;

namespace jp.dip.rocketeer.Common
{
    /// <summary>
    /// The From address and the To, Cc, Bcc and ReplyTo lists of one mail. An address that doesn't
    /// parse is reported on the console and left out.
    /// </summary>
    public class MailAddressGroup
    {
        private readonly MailAddressCollection toAddresses = new MailAddressCollection();
        private readonly MailAddressCollection ccAddresses = new MailAddressCollection();
        private readonly MailAddressCollection bccAddresses = new MailAddressCollection();

        /// <summary>null until a valid address is set.</summary>
        public MailAddress FromAddress { get; private set; }

        public MailAddressCollection ReplyToAddresses { get; } = new MailAddressCollection();

        public void SetFromAddress(string address)
        {
            if (!CommonFunction.IsStringNull(address))
            {
                FromAddress = Parse(address) ?? FromAddress;
            }
        }

        public void SetToAddress(string addresses) { AddAddresses(toAddresses, addresses); }
        public void SetCcAddress(string addresses) { AddAddresses(ccAddresses, addresses); }
        public void SetBccAddress(string addresses) { AddAddresses(bccAddresses, addresses); }
        public void SetReplyToAddress(string addresses) { AddAddresses(ReplyToAddresses, addresses); }

        public void SetToAddressFromFile(string fileName) { AddAddressesFromFile(toAddresses, fileName); }
        public void SetCcAddressFromFile(string fileName) { AddAddressesFromFile(ccAddresses, fileName); }
        public void SetBccAddressFromFile(string fileName) { AddAddressesFromFile(bccAddresses, fileName); }

        /// <summary>Fills From, To, CC and Bcc of the message.</summary>
        public void SetMailAddressToMailMessage(MailMessage message)
        {
            message.From = FromAddress;
            MailListCopy(toAddresses, message.To);
            MailListCopy(ccAddresses, message.CC);
            MailListCopy(bccAddresses, message.Bcc);
        }

        public static void MailListCopy(MailAddressCollection source, MailAddressCollection destination)
        {
            foreach (MailAddress address in source)
            {
                destination.Add(address);
            }
        }

        /// <summary>Adds one address or a comma-separated list.</summary>
        private static void AddAddresses(MailAddressCollection list, string addresses)
        {
            if (CommonFunction.IsStringNull(addresses))
            {
                return;
            }
            foreach (string address in addresses.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                MailAddress parsed = Parse(address);
                if (parsed != null)
                {
                    list.Add(parsed);
                }
            }
        }

        /// <summary>The address, or null when it doesn't parse; that is reported on the console.</summary>
        private static MailAddress Parse(string address)
        {
            try
            {
                return new MailAddress(address.Trim());
            }
            catch (Exception)
            {
                Console.Error.WriteLine("Error: Invalid MailAddress " + address);
                return null;
            }
        }

        /// <summary>Adds one address a line from the file; blank lines are skipped.</summary>
        private static void AddAddressesFromFile(MailAddressCollection list, string fileName)
        {
            string[] lines;
            try
            {
                lines = File.ReadAllLines(fileName);
            }
            catch (Exception)
            {
                Console.Error.WriteLine("Error: Cannot read MailAddress List " + fileName);
                return;
            }
            foreach (string line in lines)
            {
                if (line.Trim().Length != 0)
                {
                    AddAddresses(list, line);
                }
            }
        }
    }
}
