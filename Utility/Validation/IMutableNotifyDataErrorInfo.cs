using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Utility.Validation;
/// <summary>
/// Allows user to trigger updates and get insight into what is going on
/// </summary>
public interface IMutableNotifyDataErrorInfo : INotifyDataErrorInfo
{
	/// <summary>
	/// CallerMemberName fills in the calling property's name when none is passed.
	/// </summary>
	public void ValidateProperty(object value, [CallerMemberName] string? propertyName = null);
}
