/*
 * Wraps a float velocity resampler so that its vector fields are seen through an optional
 * reversible spatial transformer and optional transformers on speed and on direction. In
 * ResampleVxVy, a request is mapped back into source space with the inverse transformer, read
 * there, and warped onto the caller's grid in the way chosen by VelocityTransformOptions.
 * Afterwards, speed and then direction are rewritten in place and the x and y components are
 * rebuilt from them. ResampleMagDir and point sampling take shorter paths through the same inverse
 * transformer.
 */
using Geospatial.Trees;
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using Utility;
using Utility.Extensions;
using Utility.Units;

namespace Geospatial.Rasters
{
    internal class TransformedVelocityResampler : IVelocityResampler<float>
    {
        private readonly IVelocityResampler<float> _resampler;

        public Extent ValidExtent => _resampler.ValidExtent.Transform(_transformer);

        protected readonly ISpatialTransformer _transformer;
        /// <summary>
        /// Inverse of _transformer, built once in the constructor; it is null when no spatial
        /// transformer is given.
        /// </summary>
        protected readonly ISpatialTransformer _reversed;
        protected readonly VelocityTransformOptions _opts;
        protected readonly IValueTransformer<float> _magTransformer;
        protected readonly IValueTransformer<float> _dirTransformer;
        public float? NoDataValue => _resampler.NoDataValue;

        public IReadOnlyList<DateTime> Times => _resampler.Times;

        public TransformedVelocityResampler(IVelocityResampler<float> res, ISpatialTransformer spatialTransformer, VelocityTransformOptions opts,
            IValueTransformer<float> magnitudeTransformer,
            IValueTransformer<float> directionTransformer)
        {
            _resampler = res;
            _transformer = spatialTransformer;
            if (spatialTransformer != null)
            {
                // Reversibility is checked up front because the spatial paths need the inverse to
                // map the caller's grid or points back to source space.
                if (!_transformer.IsReversible)
                {
                    throw new Exception("spatialTransformer must be reversible.");
                }
                _reversed = spatialTransformer.GetInvertedTransformer();
            }
            _opts = opts;
            _magTransformer = magnitudeTransformer;
            _dirTransformer = directionTransformer;
        }


        /// <summary>
        /// The spatial step fills outVx, outVy and outVelMag for args.Raster, and the speed and
        /// direction steps then edit those same buffers. Order matters: direction is derived from
        /// components that already carry the new speed.
        /// </summary>
        public void ResampleVxVy(ResampleArgs args, int profileIndex, ref float[] outVx, ref float[] outVy, ref float[] outVelMag)
        {

            if (_transformer != null)
            {
                if (_opts == VelocityTransformOptions.PreserveValues)
                {
                    ResampleVxVy_PreserveValues(args, profileIndex, ref outVx, ref outVy, ref outVelMag);
                }
                else if (_opts == VelocityTransformOptions.Scale)
                {
                    ResampleVxVy_Scale(args, profileIndex, ref outVx, ref outVy, ref outVelMag);
                }
                else if (_opts == VelocityTransformOptions.PreserveMagnitude)
                {
                    ResampleVxVy_PreserveMagnitude(args, profileIndex, ref outVx, ref outVy, ref outVelMag);
                }
                else
                {
                    throw new NotImplementedException();
                }
            }
            else
            {
                _resampler.ResampleVxVy(args, profileIndex, ref outVx, ref outVy, ref outVelMag);
            }

            if (_magTransformer != null)
            {
                // Speed is transformed first, and ChangeMagnitude then brings each vx, vy pair in
                // line with the new speed, passing the no-data value through.
                _magTransformer.Transform(outVelMag, this.NoDataValue);

                VelocityMath.ChangeMagnitude(outVx, outVy, outVelMag, this.NoDataValue);
            }

            if (_dirTransformer != null)
            {
                // Direction gets its own buffer the length of outVelMag. It is pre-filled with the
                // no-data value when one is set; otherwise it starts at float zero.
                float[] direction = new float[outVelMag.Length];
                if (NoDataValue.HasValue)
                {
                    Utility.Buffers.ArraySetAll(direction, this.NoDataValue.Value);
                }
                // Directions are computed, transformed and written back in the FromNorthCW
                // convention, so the direction transformer always receives angles in that
                // convention.
                VelocityMath.ConvertToDir(outVx, outVy, direction, this.NoDataValue, DirectionConvention.FromNorthCW);

                _dirTransformer.Transform(direction, this.NoDataValue);

                VelocityMath.ChangeDirection(outVx, outVy, direction, DirectionConvention.FromNorthCW, this.NoDataValue);
            }
        }

        private void ResampleVxVy_PreserveValues(ResampleArgs args, int profileIndex, ref float[] outVx, ref float[] outVy, ref float[] outVelMag)
        {
            // The caller's grid is taken into source space, and the source fills fresh buffers
            // there.
            var warpedArgs = args.Transform(_reversed);
            float[] warpedVx = null, warpedVy = null, warpedMag = null;
            _resampler.ResampleVxVy(warpedArgs, profileIndex, ref warpedVx, ref warpedVy, ref warpedMag);

            var vectors = new List<float[]>() { warpedVx, warpedVy };
            IList<float[]> result = new List<float[]>() { outVx, outVy };
            // Only vx and vy are warped, as plain values with no adjustment for the transform;
            // speed is not warped here.
            RasterOperations.WarpData(warpedArgs.Raster, vectors, args.Raster, ref result, _reversed);

            // The outputs are read back from the list, because WarpData may hand back different
            // arrays through result.
            outVx = result[0];
            outVy = result[1];

            // Speed is recomputed on the output grid from the warped components, so it matches
            // them cell by cell. The buffer is first made ready with the no-data value, or zero
            // when there is none.
            args.EnsureBuffer(ref outVelMag, this.NoDataValue.GetValueOrDefault());
            VelocityMath.ComputeMagnitude(outVx, outVy, outVelMag, this.NoDataValue);
        }

        private void ResampleVxVy_PreserveMagnitude(ResampleArgs args, int profileIndex, ref float[] outVx, ref float[] outVy, ref float[] outVelMag)
        {
            throw new NotImplementedException();
        }

        private void ResampleVxVy_Scale(ResampleArgs args, int profileIndex, ref float[] outVx, ref float[] outVy, ref float[] outVelMag)
        {
            args.EnsureBuffer(ref outVx, this.NoDataValue.GetValueOrDefault());
            args.EnsureBuffer(ref outVy, this.NoDataValue.GetValueOrDefault());
            args.EnsureBuffer(ref outVelMag, this.NoDataValue.GetValueOrDefault());
            throw new NotImplementedException();
        }


        public void ResampleMagDir(ResampleArgs args, int profileIndex, ref float[] outDir, ref float[] outMag, DirectionConvention dirConvention = DirectionConvention.FromNorthCW)
        {
            // Direction and magnitude are read in source space using the caller's convention and
            // warped as plain values. The speed and direction transformers are not applied on this
            // path.
            var warpedArgs = args.Transform(_reversed);
            float[] warpedDir = null, warpedMag = null;
            _resampler.ResampleMagDir(warpedArgs, profileIndex, ref warpedDir, ref warpedMag, dirConvention);

            var vectors = new List<float[]>() { warpedDir, warpedMag };
            IList<float[]> result = new List<float[]>() { outDir, outMag };
            RasterOperations.WarpData(warpedArgs.Raster, vectors, args.Raster, ref result, _reversed);

            // outDir and outMag take the arrays that WarpData returned through the list.
            outDir = result[0];
            outMag = result[1];
        }

        public void SamplePointsVxVy(IList<Point> points, out float[,] outVx, out float[,] outVy)
        {
            if (_transformer != null)
            {
                if (_opts == VelocityTransformOptions.PreserveValues)
                {
                    // Points are moved back into source space and sampled there. The components
                    // come back as the source gives them.
                    var warpedPoints = _reversed.Transform(points);
                    _resampler.SamplePointsVxVy(warpedPoints, out outVx, out outVy);
                }
                else if (_opts == VelocityTransformOptions.Scale)
                {
                    throw new NotImplementedException();
                }
                else
                {
                    throw new NotImplementedException();
                }
            }
            else
            {
                _resampler.SamplePointsVxVy(points, out outVx, out outVy);
            }

            if (_magTransformer != null)
            {
                throw new NotImplementedException();
            }

            if (_dirTransformer != null)
            {
                throw new NotImplementedException();
            }
        }
    }
}
