/*
 * Internal class whose only member reports IsReversible as false.
 */
namespace Geospatial.Rendering.Helpers;

internal class BlackAndWhiteToBlackAlphaTransformer
{
	public bool IsReversible { get; } = false;
}
