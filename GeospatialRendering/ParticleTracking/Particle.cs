using Geospatial.Vectors;

namespace Geospatial.Rendering.ParticleTracking
{
    /// <summary>
    /// Tracks the age and position of a particle
    /// </summary>
    public class Particle
    {
        /// <summary>
        /// Age starts at 0 unless given.
        /// </summary>
        public int Age { get; set; }
        public Point Position { get; set; }

        public Particle(Point position)
        {
            Age = 0;
            Position = position;
        }

        public Particle(int age, Point position)
        {
            Age = age;
            Position = position;
        }
    }
}
