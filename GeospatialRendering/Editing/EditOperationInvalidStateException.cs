/*
 * Exception type that passes its message straight to the base Exception.
 */
namespace Geospatial.Rendering.Editing;

public class EditOperationInvalidStateException(string message) : Exception(message);
