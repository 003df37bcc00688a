/*
 * Access levels for generated code: public, protected or private.
 */
namespace Utility.Systems.CodeGeneration;
public enum AccessModifier
{
    Public,
    Protected,
    Private
}
