/*
 * Holds SMTP mail settings as public fields; strings start empty, numbers at zero and flags false.
 */
using CLDBCommon;
public class ESSmtpSetting
{
	public string SmtpServer = "";
	public bool UseSmtp;
	public int SmtpPort;
	public string EmailAccount = "";
	public string EmailAddress = "";
	public int SmtpAuth;
	public string EmailPassword = "";
	public string NickName = "";
	public bool UseSSL;
	public int SmtpMaxNum;
	public ESSmtpSetting()
	{
	}
}
