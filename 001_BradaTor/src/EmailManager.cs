/*
 * Sends a plain email built from a template file: LoadMessage reads the file named under the
 * MailMessagesPath app setting, and Sendemail swaps the <%dynamic%> marker for caller text and
 * sends through the local SMTP server.
 */
using System;
using System.Web.Mail;

namespace BradaTor
{
	public class EmailManager
	{
		public EmailManager()
		{
		}

		public static void Sendemail(string strTo, string strFrom, string strSubject, string strDynamicContent, String strErrorMsgFileName)
		{
			// Build the message
			System.Text.StringBuilder sbMessage = LoadMessage(strErrorMsgFileName);
			// Every occurrence of the marker is replaced; a template without it is sent unchanged.
			sbMessage.Replace("<%dynamic%>", strDynamicContent);

			// Build the Envelope
			MailMessage objMail = new MailMessage();
			objMail.To = strTo;
			objMail.From = strFrom;
			objMail.Subject = strSubject;
			objMail.Body = sbMessage.ToString();

			// SmtpServer is static, so this setting holds for every later send in the process.
			SmtpMail.SmtpServer = "localhost";
			SmtpMail.Send(objMail);
		}

		/// <summary>
		/// This method loads the email messages from the file system.
		/// </summary>
		private static System.Text.StringBuilder LoadMessage(string filename)
		{
			string strMsgPath = System.Configuration.ConfigurationSettings.AppSettings["MailMessagesPath"] + @"\" + filename;
			System.Text.StringBuilder sbMessage = new System.Text.StringBuilder();
			if(System.IO.File.Exists(strMsgPath))
			{
				System.IO.StreamReader sr = System.IO.File.OpenText(strMsgPath);
				sbMessage.Append(sr.ReadToEnd());
				sr.Close();
				sr = null;
			}
			else
			{
				// Thrown before the envelope is built, so a missing template means nothing is
				// sent.
				throw(new System.IO.FileNotFoundException("config setting for mailmessages path is incorrent:" + strMsgPath));
			}
			return sbMessage;
		}
	
	}
}
