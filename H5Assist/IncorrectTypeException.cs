/*
 * Exception reporting a type mismatch, giving object name, calling member and expected type name.
 */
using System;
using System.Runtime.CompilerServices;

namespace H5Assist;

public class IncorrectTypeException(string objectName, Type typeExpected, [CallerMemberName] string callerName = "") : Exception("ERROR: Incorrect Type in " + objectName + "." + callerName + " (Expected " + typeExpected.Name + ")");
