/*
 * Finds a child element by exact name, else by name ignoring case; returns null when nothing
 * matches.
 */
using System.Xml.Linq;

namespace Utility.Systems;

public static class XMLExtensions
{
	public static XElement ElementCaseInsensitive(this XElement element, XName name)
	{
		var val = element.Element(name);
		if (val != null)
		{
			return val;
		}
		return element.Elements().Where(e => e.Name.LocalName.ToString().ToLowerInvariant() == name.ToString().ToLowerInvariant()).FirstOrDefault();
	}
}
