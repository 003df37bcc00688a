/*
 * Unit systems: US customary, SI, or a null unit system.
 */
namespace Utility.Units;
public enum UnitSystem
{
	USCustomary,
	SI,
	NullUnitSystem,
}
