/*
 * Field holder for one response: error code and text, headers, raw body, parsed document and
 * payload.
 */
using System.Net;
using System.Xml;

namespace ValvoVex.DMZ.API
{
	internal class ResponseContainer
	{
		public int ErrorCode;
		public string ErrorDescription;
		public WebHeaderCollection ResponseHeaders;
		public string ResponseString;
		public XmlDocument ResponseDocument;
		public XmlElement Payload;
	}
}
