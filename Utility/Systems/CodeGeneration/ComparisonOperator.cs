/*
 * Six comparison operators: equal, not equal, greater, at least, less, at most.
 */
namespace Utility.Systems.CodeGeneration;

public enum ComparisonOperator
{
    EQ,
    NEQ,
    GT,
    GTE,
    LT,
    LTE
}
