/*
 * Exception reporting a dimension mismatch, with object name, calling member and expected
 * dimension count.
 */
using System;
using System.Runtime.CompilerServices;

namespace H5Assist;

public class IncorrectDimensionException(string objectName, int dimensionsExpected, [CallerMemberName] string callerName = "") : Exception("ERROR: Incorrect Dimensions in " + objectName + "." + callerName + " (Expected " + dimensionsExpected + ")");
