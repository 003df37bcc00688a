/*
 * Exception reporting an object that the named calling member could not find.
 */
using System;
using System.Runtime.CompilerServices;

namespace H5Assist;

public class ObjectNotFoundException(string objectName, [CallerMemberName] string callerName = "") : Exception("ERROR: " + objectName + " not found in " + callerName);
