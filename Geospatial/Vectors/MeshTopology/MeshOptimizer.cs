/*
 * Provides base classes for passes that adjust a SlidingMesh: MeshOptimizer repeats a single pass,
 * and MeshPostprocess applies one step, doing nothing by default. Optimize calls OptimizeOnce up
 * to iterations times and gives each pass a sub-reporter for its share of progress. It stops early
 * when a pass reports no change, or when cancellation is requested.
 */
using System;
using System.Collections.Generic;
using Geospatial;
using Geospatial.DataStructures;
using Utility.Progress;
using Utility.Extensions;
using Utility.Mathematics;


namespace Geospatial.Vectors.MeshTopology
{
    public class OptimizeException : Exception
    {
        public OptimizeException(string message) : base(message) { }
    }

    public abstract class MeshOptimizer
    {
        public IList<int> nodes;
        public SlidingMesh mesh;
        public MeshOptimizer(SlidingMesh mesh, IList<int> nodes = null)
        {
            this.nodes = nodes;
            this.mesh = mesh;
        }

        public void Optimize(int iterations,
            Utility.Progress.ProgressReporter? reporter = null)
        {
            reporter ??= Utility.Progress.ProgressReporter.None();
            float progressPerLoop = 1.0f / iterations;

            for (int loop = 0; loop < iterations; loop++)
            {
                // With 4 iterations, pass 2 reports from an offset of 50 with a scale of 0.25.
                var subReporter = reporter.WithProgressModifier((int)((loop / (float)iterations) * 100), progressPerLoop);
                if (!OptimizeOnce(subReporter))
                    break;
                // On cancellation it returns without reporting 100. A pass that reports no change
                // breaks the loop and still reaches the final report.
                if (reporter.CancelRequested)
                    return;
            }

            reporter.ReportProgress(100);
        }

        // Returns true if it did something
        public abstract bool OptimizeOnce(ProgressReporter? reporter = null);
        protected virtual IList<int> DefaultNodes()
        {
            return mesh.ValidNodes();
        }
    }

    public abstract class MeshPostprocess
    {
        public SlidingMesh mesh;

        public MeshPostprocess(SlidingMesh mesh)
        {
            this.mesh = mesh;
        }

        public virtual void Apply(Utility.Progress.ProgressReporter? reporter = null)
        {
        }
    }
}
