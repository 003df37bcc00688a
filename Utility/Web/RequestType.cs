namespace Utility.Web;

/// <summary>
/// Supported HTTP methods
/// </summary>
public enum RequestType
{
	/// <summary>
	/// Only these four methods are listed.
	/// </summary>
	GET,
	POST,
	PUT,
	DELETE
}
