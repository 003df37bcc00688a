/*
 * Parameterless callback type tied to a timestep being added.
 */
namespace Geospatial {
    public delegate void TimestepAddedEvent();
}
