/*
 * Member modifiers for generated code: none, static or constant.
 */
namespace Utility.Systems.CodeGeneration;
public enum InstanceModifier
{
    None, Static, Constant
}
