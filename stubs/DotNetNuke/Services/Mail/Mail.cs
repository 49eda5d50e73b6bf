// Stand-in for the CMS host's API: the host's mail. SendMail sends through System.Net.Mail with the host's
// system.net/mailSettings/smtp section (web.config). Mono's SmtpClient takes only the section's network settings,
// so the section's delivery method and pickup folder are applied here (the example host drops mail as files).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Net.Configuration;
using System.Net.Mail;
using System.Text;
using System.Text.RegularExpressions;

namespace DotNetNuke.Services.Mail
{
    public enum MailFormat
    {
        Text,
        Html,
        Multipart // an HTML body sent with a text part (the module's Multipart Email setting)
    }

    public enum MailPriority
    {
        Normal
    }

    public class Mail
    {
        /// <summary>Sends a message; addresses may be lists separated by ';' or ','. Returns "" or the error.</summary>
        public static string SendMail(string mailFrom, string mailTo, string cc, string bcc, string replyTo, MailPriority priority,
            string subject, MailFormat bodyFormat, Encoding bodyEncoding, string body, List<Attachment> attachments,
            string smtpServer, string smtpAuthentication, string smtpUsername, string smtpPassword, bool smtpEnableSSL)
        {
            try
            {
                using (var message = new MailMessage())
                {
                    message.From = new MailAddress(mailFrom);
                    AddAddresses(message.To, mailTo);
                    AddAddresses(message.CC, cc);
                    AddAddresses(message.Bcc, bcc);
                    AddAddresses(message.ReplyToList, replyTo);
                    message.Subject = subject ?? "";
                    message.Body = body ?? "";
                    message.IsBodyHtml = bodyFormat == MailFormat.Html;
                    if (bodyFormat == MailFormat.Multipart)
                    {
                        // the text as the body (UTF-8 unless given: Mono would send it as us-ascii), the HTML as its alternate view
                        message.Body = ConvertToText(message.Body);
                        message.BodyEncoding = Encoding.UTF8;
                        message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(body, bodyEncoding, "text/html"));
                    }
                    if (bodyEncoding != null)
                    {
                        message.BodyEncoding = bodyEncoding;
                        message.SubjectEncoding = bodyEncoding;
                    }
                    foreach (Attachment attachment in attachments ?? new List<Attachment>())
                    {
                        message.Attachments.Add(attachment);
                    }

                    var client = string.IsNullOrEmpty(smtpServer) ? new SmtpClient() : new SmtpClient(smtpServer);
                    var section = ConfigurationManager.GetSection("system.net/mailSettings/smtp") as SmtpSection;
                    if (string.IsNullOrEmpty(smtpServer) && section != null && section.DeliveryMethod != SmtpDeliveryMethod.Network)
                    {
                        client.DeliveryMethod = section.DeliveryMethod;
                        client.PickupDirectoryLocation = section.SpecifiedPickupDirectory.PickupDirectoryLocation;
                        // the dropped file names every recipient and the reply address (Mono writes neither Bcc nor Reply-To)
                        if (message.ReplyToList.Count > 0) message.Headers["Reply-To"] = message.ReplyToList.ToString();
                        message.Headers["X-Receiver"] = string.Join(", ", message.To.Concat(message.CC).Concat(message.Bcc).Select(r => r.Address));
                    }
                    if (!string.IsNullOrEmpty(smtpUsername)) client.Credentials = new System.Net.NetworkCredential(smtpUsername, smtpPassword);
                    client.EnableSsl = smtpEnableSSL;
                    client.Send(message);
                }
                return "";
            }
            catch (Exception exc)
            {
                return exc.Message;
            }
        }

        /// <summary>The text of an HTML body: white space collapsed as HTML shows it, a line break or the end of a block
        /// a new line, other tags a space, entities decoded.</summary>
        private static string ConvertToText(string html)
        {
            string text = Regex.Replace(Regex.Replace(html, @"\s+", " "), @"<br\s*/?>|</(p|div|tr|h\d)>", "\n", RegexOptions.IgnoreCase);
            text = Regex.Replace(Regex.Replace(text, "<[^>]*>", " "), " {2,}", " ");
            return WebUtility.HtmlDecode(Regex.Replace(text, " ?\n ?", Environment.NewLine)).Trim();
        }

        private static void AddAddresses(MailAddressCollection addresses, string list)
        {
            foreach (string address in (list ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (address.Trim() != "") addresses.Add(address.Trim());
            }
        }
    }
}
