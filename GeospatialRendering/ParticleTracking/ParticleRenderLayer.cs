/*
 * Abstract base for render layers that keeps a private list of Particle objects, created empty
 * with each instance.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Dynamic;
using System.Runtime.CompilerServices;

namespace Geospatial.Rendering.ParticleTracking
{
    public abstract class ParticleRenderLayer : RenderLayer
    {
        private readonly List<Particle> _particles = new List<Particle>();

        public ParticleRenderLayer()
        {

        }
    }
}
