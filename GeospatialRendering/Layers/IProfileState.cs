/*
 * Exposes a ProfileState for types that carry one.
 */
namespace Geospatial.Rendering.Layers;
public interface IProfileState
{
	ProfileState ProfileState { get; }
}
