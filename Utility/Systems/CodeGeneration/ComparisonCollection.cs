/*
 * Declares an empty public class with no members or behaviour.
 */
namespace Utility.Systems.CodeGeneration;

public class ComparisonCollection
{
}
