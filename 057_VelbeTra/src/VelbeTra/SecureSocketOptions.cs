namespace VelbeTra {
	// Remarks: The SecureSocketOptions determine how the session is secured.
	public enum SecureSocketOptions {
		// Remarks: No secure connection.
		None,
		// Remarks: On connect secure connection.
		SslOnConnect,
		// Remarks: On server supports STARTTLS secure connection.
		StartTls
	}
}
