/*
 * Further keywords for code generation, such as If, Else, Throw and Return.
 */
namespace Utility.Systems.CodeGeneration;

public enum KeywordExtras
{
    If, Else, New, Class, Throw, Namespace, Imports, Return
}
