/*
 * Exception naming a missing attribute, the group or dataset searched, and the calling member.
 */
using System;
using System.Runtime.CompilerServices;

namespace H5Assist;

public class AttributeNotFoundException(string objectName, string attributeName, [CallerMemberName] string callerName = "") : Exception("ERROR: Attribute '" + attributeName + "' not found on group/dataset '" + objectName + "' in " + callerName);
