/*
 * Four arithmetic operators: add, multiply, subtract and divide, in that order.
 */
namespace Utility.Systems.CodeGeneration;
public enum MathOperator
{
    Add,
    Multiply,
    Subtract,
    Divide
}
