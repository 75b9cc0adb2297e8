// Stand-ins (for stubs/Xsp4/make.sh) for the legacy TLS types of Mono.Security (Mono.Security.Protocol.Tls) that Debian's
// xsp4 4.2 refers to and Mono 6.8 no longer has. xsp4 runs here without SSL, so they only let its
// classes load: making an SSL stream throws.
namespace Mono.Security.Protocol.Tls
{
	using System;
	using System.IO;
	using System.Security.Cryptography;
	using System.Security.Cryptography.X509Certificates;

	public enum SecurityProtocolType
	{
		Default = -1073741824,
		Ssl2 = 12,
		Ssl3 = 48,
		Tls = 192,
	}

	public delegate AsymmetricAlgorithm PrivateKeySelectionCallback(X509Certificate certificate, string targetHost);

	public delegate bool CertificateValidationCallback(X509Certificate certificate, int[] certificateErrors);

	public class SslStreamBase : MemoryStream
	{
		public int CipherStrength { get { throw new NotSupportedException(); } }
		public int KeyExchangeStrength { get { throw new NotSupportedException(); } }
	}

	public class SslServerStream : SslStreamBase
	{
		public SslServerStream(Stream stream, X509Certificate serverCertificate, bool clientCertificateRequired, bool ownsStream)
		{
			throw new NotSupportedException("SSL");
		}

		public PrivateKeySelectionCallback PrivateKeyCertSelectionDelegate { get; set; }
		public CertificateValidationCallback ClientCertValidationDelegate { get; set; }
	}
}
