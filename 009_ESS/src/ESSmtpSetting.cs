/*
 * Holds SMTP mail settings as public, mutable fields, with every string field starting empty
 * rather than null.
 */
using System.Runtime.CompilerServices;

public class ESSmtpSetting
{
	public ESSmtpSetting()
	{

		// Only strings are set here; the bool and int fields keep their defaults of false and
		// zero.
		SmtpServer = "";
		EmailAccount = "";
		EmailAddress = "";
		EmailPassword = "";
		NickName = "";
	}

	public bool UseSmtp;
	public string SmtpServer;
	public int SmtpPort;
	public int SmtpAuth;
	public bool UseSSL;
	public string EmailAccount;
	public string EmailAddress;
	public string EmailPassword;
	public int SmtpMaxNum;
	public string NickName;
}
