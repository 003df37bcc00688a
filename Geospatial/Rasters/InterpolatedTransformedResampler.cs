/*
 * Exposes one float source as 101 profiles that step from the untransformed data to data warped by
 * a spatial transform. Profile 0 is the source as is, and profile 100 warps it through the
 * inverted transform. Each profile k in between warps through an Interpolator that moves each
 * point k/100 of the way toward its fully transformed position. Centres computed once in the
 * constructor anchor that interpolation.
 */
using Geospatial.Rasters;
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using Utility.Memory;

namespace Geospatial.Rasters
{
    public class InterpolatedTransformedResampler : IMultiBandResampler<float>
    {
        private class Interpolator : ISpatialTransformer
        {
            private readonly Point _initCoM;
            private readonly Point _newCoM;
            private readonly Point _newBasis;
            private readonly float _fractionAlong;
            private readonly ISpatialTransformer _baseTransformer;
            private readonly TransformInterpolationScheme _scheme;

            public bool IsReversible => false;

            public Interpolator(ISpatialTransformer baseTransformer, Point initCoM, Point newCoM, float fractionAlong, TransformInterpolationScheme scheme)
            {
                _initCoM = initCoM;
                _newCoM = newCoM;
                _baseTransformer = baseTransformer;
                _fractionAlong = fractionAlong;

                // The interpolated frame's centre sits fractionAlong of the way from the old
                // centre to the new one; with centres (0,0) and (10,0) and fraction 0.25 it is
                // (2.5,0).
                _newBasis = _initCoM.Translate(_initCoM.To(_newCoM).Ratio(fractionAlong));
                _scheme = scheme;
            }

            public void Transform(Memory<Point> points, Memory<Point> transformed)
            {
                // Each point first goes through the full base transform. Its offset from the new
                // centre is then blended with its original offset from the old centre. Example
                // with the linear scheme and the centres above: point (1,0) mapping to (12,0) has
                // offsets (1,0) and (2,0), blends to (1.25,0) and lands at (3.75,0).
                var basisXfrm = _baseTransformer.Transform(points);
                Span<Point> src = points.Span;
                Span<Point> dst = transformed.Span;
                for (int i = 0; i < points.Length; i++)
                {
                    Point pt = src[i];
                    Point xfrmS = basisXfrm[i];

                    Vector offsetS = _initCoM.To(pt);
                    Vector offsetD = _newCoM.To(xfrmS);

                    Vector newOffset;
                    if (_scheme == TransformInterpolationScheme.LinearDxDy)
                    {
                        double dX = offsetD.DeltaX - offsetS.DeltaX;
                        double dY = offsetD.DeltaY - offsetS.DeltaY;

                        newOffset = new Vector(offsetS.DeltaX + dX * _fractionAlong, offsetS.DeltaY + dY * _fractionAlong);
                    }
                    else // Angle and Magnitude...
                    {
                        double magS = offsetS.Length;
                        double magD = offsetD.Length;
                        double deltaMag = magD - magS;
                        double angDelta = offsetS.AngleBetweenRads(offsetD);

                        // An angle past π is shifted down by 2π, so the offset turns the shorter
                        // way round instead of nearly a full turn.
                        if (angDelta > Math.PI)
                            angDelta = angDelta - Math.Tau;
           
                        // Magnitude and angle are blended separately: the source offset is rotated
                        // by a fraction of the angle difference and rescaled to the blended
                        // length.
                        double newMag = magS + deltaMag * _fractionAlong;
                        double newAng = angDelta * _fractionAlong;
                        newOffset = offsetS.Rotate(newAng).ScaleTo(newMag);
                    }

                    dst[i] = _newBasis.Translate(newOffset);
                }
            }

            public void ReverseTransform(Memory<Point> points, Memory<Point> transformed)
            {
                throw new NotImplementedException();
            }
        }

        private readonly IResample<float> _baseData;
        private readonly ISpatialTransformer _transformer;
        private readonly ISpatialTransformer _reversed;
        private Point _baseCoM;
        private Point _newCoM;
        private TransformInterpolationScheme _scheme;

        /// <summary>
        /// Profile indexes run from 0 to 100, each worth one percent of the transform.
        /// </summary>
        public int ProfileCount => 101;

        public Extent ValidExtent => _baseData.ValidExtent;

        public float? NoDataValue => _baseData.NoDataValue;

        public InterpolatedTransformedResampler(IResample<float> baseData, ISpatialTransformer transformer, TransformInterpolationScheme scheme = TransformInterpolationScheme.LinearDxDy)
        {
            _baseData = baseData;
            _transformer = transformer;
            // Target grids are mapped into source space with the inverted transform, so the warps
            // and the Interpolator use it.
            _reversed = transformer.GetInvertedTransformer();

            Init(_baseData.ValidExtent);
            _scheme = scheme;
        }
     
        /// <summary>
        /// The old centre is the plain extent centre. The new one is the centroid of the polygon
        /// formed by the forward-transformed extent border, so a skewed or curved outline is
        /// followed.
        /// </summary>
        private void Init(Extent ext)
        {
            _baseCoM = ext.Center;
            var boundary = ext.GetBorderPoints();
            var xfrmd = _transformer.Transform(boundary);
            var p = Polygon.CreateWithBuffer(xfrmd, null, null);
            _newCoM = p.ComputeCentroid();
        }

        public void Resample(ResampleArgs args, int bandIndex, Memory<float> outData, ResampleCache? cache = null)
        {
            args.EnsureBuffer(outData, NoDataValue);
            if (bandIndex == 0)
            {
                _baseData.Resample(args, outData);
                return;
            }

            if (bandIndex == 100)
            {
                // If the target cannot be mapped into source space, the method returns with the
                // output as EnsureBuffer left it.
                if (!args.TryTransform(_reversed, out ResampleArgs xfrmd))
                    return;
                int xlen = xfrmd.Raster.CellCount;
                // A pooled buffer sized to the mapped grid holds the source values read there, and
                // Warp then carries them onto the target grid.
                using var mem = SharedMemoryPool<float>.Rent(xlen, out Memory<float> xfrmdData);
                _baseData.Resample(xfrmd, xfrmdData);

                RasterOperations.Warp<float>(xfrmd.Raster, xfrmdData, args.Raster, outData, _reversed);
            }
            else
            {
                // Band 37 gives fraction 0.37, and a new Interpolator is built per call for that
                // fraction.
                float frac = bandIndex / 100f;
                var interpolator = new Interpolator(_reversed, _baseCoM, _newCoM, frac, _scheme);
                if (!args.TryTransform(interpolator, out ResampleArgs xfrmd))
                    return;

                int xlen = xfrmd.Raster.CellCount;
                using var mem = SharedMemoryPool<float>.Rent(xlen, out Memory<float> xfrmdData);
                _baseData.Resample(xfrmd, xfrmdData);

                RasterOperations.Warp<float>(xfrmd.Raster, xfrmdData, args.Raster, outData, interpolator);
            }
        }

        public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<float>[] outData)
        {
            throw new NotImplementedException();
        }

        public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<float>[] outData)
        {
            throw new NotImplementedException();
        }

        public void SamplePoints(Memory<Point> points, int bandIndex, Memory<float> outData)
        {
            throw new NotImplementedException();
        }
    }
}
