/*
 * Primitive value types plus Void that code generation can name.
 */
namespace Utility.Systems.CodeGeneration;
public enum Types
{
    Bool,
    String,
    Int,
    Long,
    Float,
    Double,
    Void
}
