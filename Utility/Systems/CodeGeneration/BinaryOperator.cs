/*
 * Logical operators AND and OR for joining generated conditions.
 */
namespace Utility.Systems.CodeGeneration;

public enum BinaryOperator
{
    AND,
    OR
}
