/*
 * Sends one mail message through System.Web.Mail. The sender address and SMTP server come from
 * ConfigManage, and a CDO authentication field is added to the message before sending.
 */
using System;
using System.Web.Mail;

namespace RentaTo
{
	/// <summary>
	/// Summary description for EmailManage.
	/// </summary>
	public class EmailManage
	{
		private EmailManage(){}
        public static void Send(string mailTo, string subject, string body)
        {

            MailMessage m = new MailMessage();
            m.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "2");
            m.From = ConfigManage.EmailFrom;
			
            // validate arguments
			if ((mailTo == null) || (subject == null) || (body == null))
				throw new NullReferenceException("One of mailTo, subject, body is null");

            m.To = mailTo;
            m.Subject = subject;
            m.Body = body;
            // SmtpServer is a static property, so setting it here changes the server for every
            // SmtpMail.Send in the process.
            SmtpMail.SmtpServer = ConfigManage.SmtpServer;
            SmtpMail.Send(m);
        }
	}
}
