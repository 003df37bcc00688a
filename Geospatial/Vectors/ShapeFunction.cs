using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Class wrapping up the point data when computing lagrange basis functions. The mesh and polygon
    /// are both geometry of a finite size. By wrapping them up in this class we can efficiency compute 
    /// the geometry values at points within the shape
    /// 
    /// Computes shape functions efficiently without
    /// having to recompute the constant intermediate values each time.
    /// </summary>
    public class ShapeFunction
    {
        private Polygon _polygon;

        //Since the objects themselves are not thread safe, I need a buffer
        //offered per thread. Our hero!
        private ThreadLocal<PixelComputeBuffer> _buffers; 

        /// <summary>
        /// Each thread gets its own buffer, sized to the polygon's point count the first time that
        /// thread computes.
        /// </summary>
        public ShapeFunction(Polygon pgon)
        {
            _polygon = pgon;
            _buffers = new ThreadLocal<PixelComputeBuffer>(()=> {
                return new PixelComputeBuffer(_polygon.PointCount);
            });
        }

        public double[] ComputeWeights(Point pt)
        {   
            int ptCount = _polygon.PointCount;
            // The buffer is a struct, so Value is a copy, but its arrays are shared references;
            // writes into them persist for this thread.
            var buf = _buffers.Value;
            var xprods = GetPixelXProducts(pt, buf);
           
            //Fix problems where the point lies on an edge.
            for (int i = 0; i < xprods.Length; i++)
            {
                // A zero means the point is collinear with that segment and would zero every
                // weight multiplying it; the small positive value keeps those weights small but
                // nonzero.
                if (xprods[i] == 0)
                {
                    xprods[i] = .00001;
                }
            }

            var polygonWeights = new double[ptCount];
            double h = 0;

            for (int i = 0; i < ptCount; i++)
            {
                // Weight i multiplies every slot except i and the previous index; for a triangle
                // one factor remains, e.g. vertex 0 with previous 2 uses slot 1 alone.
                int p1Idx = i;
                int p2Idx = _polygon.PreviousPointIndex(i); 

                double tmp = 1.0;
                for (int j = 0; j < ptCount; j++)
                {
                    if (j != p1Idx && j != p2Idx)
                    {
                        tmp *= xprods[j];
                    }
                }

                polygonWeights[i] = tmp;
                h += tmp;
            }

            for (int i = 0; i < ptCount; i++)
            {
                // Dividing by the total makes the weights sum to 1; a zero total gives non-finite
                // weights.
                polygonWeights[i] = polygonWeights[i] / h;
            }


            return polygonWeights;
        }

        public double ComputeZ(Point pt)
        {
            var weights = ComputeWeights(pt);
            double sum = 0;
            for (int i = 0; i < _polygon.PointCount; i++)
            {
                sum += weights[i] * _polygon.Z[i];
            }

            return sum;
        }

        public double ComputeM(Point pt)
        {
            var weights = ComputeWeights(pt);
            double sum = 0;
            for (int i = 0; i < _polygon.PointCount; i++)
            {
                sum += weights[i] * _polygon.M[i];
            }

            return sum;
        }

        public double Compute(Point pt, IList<double> polygonPointValues)
        {
            // Values must align one to one with the polygon points; null or a count mismatch
            // throws ArgumentException.
            if (polygonPointValues == null || polygonPointValues.Count != _polygon.PointCount)
            {
                throw new ArgumentException("polygonPointValues");
            }

            var weights = this.ComputeWeights(pt);
            double sum = 0;
            for (int i = 0; i < _polygon.PointCount; i++)
            {
                sum += weights[i] * polygonPointValues[i];
            }

            return sum;
        }

        public float Compute(Point pt, IList<float> polygonPointValues)
        {
            if(polygonPointValues == null || polygonPointValues.Count != _polygon.PointCount)
            {
                throw new ArgumentException("polygonPointValues");
            }

            var weights = this.ComputeWeights(pt);
            // Accumulates in double and narrows to float once at the end.
            double sum = 0;
            for (int i = 0; i < _polygon.PointCount; i++)
            {
                sum += weights[i] * polygonPointValues[i];
            }

            return (float)sum;
        }

        #region Mesh Weights

        /// <summary>
        /// Mesh form: the cell's faces take the place of polygon segments, and each product is also
        /// scaled by the cross product of the three face points around corner i.
        /// </summary>
        private static void PrinerexWeights(Point point, Mesh mesh, int cIdx, float areaTolerance, PixelComputeBuffer buf, ref float[] fpWeights, ref float[] velocityWeights)
        {
            var cell = mesh.Cells[cIdx];
            int faceCount = cell.Faces.Count;
            int weightCount = faceCount;

            //Get the cross products
            var xprods = GetPixelXProducts(mesh, cIdx, point, buf);

            //Fix problems where the point lies on an edge.
            for (int i = 0; i < xprods.Length; i++)
            {
                if (xprods[i] == 0)
                {
                    xprods[i] = .00001;
                }
            }

            var polygonWeights = new double[weightCount];
            double h = 0;

            for (int i = 0; i < weightCount; i++)
            {
                int p1Idx = i;
                int p2Idx = i - 1;
                if (p2Idx == -1) { p2Idx = weightCount - 1; }

                double tmp = 1.0;
                for (int j = 0; j < weightCount; j++)
                {
                    if (j != p1Idx && j != p2Idx)
                    {
                        tmp *= xprods[j];
                    }
                }

                int thisFaceIdx = i;
                int prevFaceIdx = i - 1;
                if (prevFaceIdx == -1) { prevFaceIdx = faceCount - 1; }
                var thisFace = cell.Faces[thisFaceIdx];
                var prevFace = cell.Faces[prevFaceIdx];

                //Find the fps this face sees
                var v = mesh.Faces[prevFace].GetFPPrev(cIdx);
                var w = mesh.Faces[prevFace].GetFPNext(cIdx);
                var x = mesh.Faces[thisFace].GetFPNext(cIdx);

                var vPt = mesh.FacePoints[v].Point;
                var wPt = mesh.FacePoints[w].Point;
                var xPt = mesh.FacePoints[x].Point;

                var xp = tmp * Vector.CrossProduct(wPt, xPt, vPt);
                polygonWeights[i] = xp;
                h += xp;
            }


            fpWeights = new float[weightCount];
            bool flip = false;
            for (int i = 0; i < weightCount; i++)
            {
                if(polygonWeights[i] < 0)
                {
                    flip = true;
                }

                fpWeights[i] = (float)(polygonWeights[i] / h);
            }

            
            // First half receives the final fpWeights; second half holds, per face, twice the
            // amount Donate moves onto it.
            velocityWeights = new float[faceCount * 2];

            //If any weight came out negative, clamp the negative weights to zero
            //and renormalize the remaining ones.
            if(flip)
            {
                float sum = 0;
                for (int i = 0; i < fpWeights.Length; i++)
                {
                    if(fpWeights[i] < 0)
                    {
                        fpWeights[i] = 0;
                    }
                    else
                    {
                        sum += fpWeights[i];
                    }
                }

                //If the sum of the positive weights is zero, then you are in a bad place
                //so you might as well keep on going...
                if (sum != 0)
                {
                    for (int i = 0; i < weightCount; i++)
                    {
                        fpWeights[i] = fpWeights[i] / sum;
                        velocityWeights[i] = fpWeights[i];
                    }
                }
            }

            // Donate takes its count from buf, so the buffer must be sized to this cell's face
            // count.
            Donate(fpWeights, velocityWeights, buf);
        }

        private static void Donate(float[] fpWeights, float[] velocityWeights, PixelComputeBuffer buf)
        {
            int weightCount = buf.Count;

            //Remember this problem. It is like trying to find a donation equilibrium. So give and take. If one face can
            //give 5, but the connecting face can only take 3...
            double[] cwCanGive = buf.CWCanGive;
            double[] ccwCanGive = buf.CCWCanGive;

            for (int i = 0; i < weightCount; i ++)
            {
                int im1 = i - 1;
                int ip1 = i + 1;
                if (im1 == -1) { im1 = weightCount - 1; }
                if (ip1 == weightCount) { ip1 = 0; }

                float w1 = fpWeights[i]; //this-face
                float w2 = fpWeights[im1]; //cw face
                float w3 = fpWeights[ip1]; //ccw face

                // Splits w1 between its neighbours in proportion to their weights, so the two
                // shares add to w1: with w1 0.2, w2 0.3, w3 0.1, propGive is 0.5 and the shares
                // are 0.15 and 0.05.
                float gives = w2 + w3;
                if (gives != 0.0)
                {
                    double propGive = (double)w1 / gives; //%give
                    cwCanGive[i] = propGive * w2;
                    ccwCanGive[i] = propGive * w3;
                }
                else
                {
                    cwCanGive[i] = 0.0;
                    ccwCanGive[i] = 0.0;
                }

                velocityWeights[i] = fpWeights[i];
            }

            //Give
            for (int i = 0; i < weightCount; i++)
            {
                //CW Face to CCW
                int cw = i;
                int ccw = i + 1;
                int faceToFace = i;

                if (ccw == weightCount) { ccw = 0; }

                double cwGive = ccwCanGive[cw];
                double ccwGive = cwCanGive[ccw];

                // Face i sits between points i and i+1; the smaller offer is taken, so neither
                // point gives more than its share.
                double give = Math.Min(cwGive, ccwGive);

                //Now apply the gives
                velocityWeights[cw] -= (float)give;
                velocityWeights[ccw] -= (float)give;
                // Both points lose give and the face gains twice that, keeping the total of
                // velocityWeights equal to the sum of fpWeights.
                velocityWeights[weightCount + faceToFace] = ((float)give) * 2;
            }
        }

        private static double[] GetPixelXProducts(Mesh mesh, int cIdx, Point p, PixelComputeBuffer buf)
        {
            //This is the cell pixel; order is 1, 2, 3, 4
            var cell = mesh.Cells[cIdx];
            // buf.XProducts must hold at least as many entries as the cell has faces.
            int faceCount = cell.Faces.Count;

            //To take advantage of caching, grab this from new master buffer
            var xprods = buf.XProducts;

            //Ok we want to get the cross product over each face (so only one a quad here)
            for (int i = 0; i < faceCount; i++)
            {
                int faceIdx = cell.Faces[i];
                var face = mesh.Faces[faceIdx];
                int fromPIdx = face.GetFPPrev(cIdx);
                int toPIdx = face.GetFPNext(cIdx);

                var fromP = mesh.FacePoints[fromPIdx].Point;
                var toP = mesh.FacePoints[toPIdx].Point;

                xprods[i] = Vector.CrossProduct(p, fromP, toP);
            }

            return xprods;
        }

        /// <summary>
        /// Computes the cross product of the point with each polygon segment, writing the
        /// results into the given buffer.
        /// </summary>
        private double[] GetPixelXProducts(Point p, PixelComputeBuffer buf)
        {
            //To take advantage of caching, grab this from new master buffer
            var xprods = buf.XProducts;

            //Ok we want to get the cross product over each face (so only one a quad here)
            for (int i = 0; i < _polygon.SegmentCount; i++)
            {
                var seg = _polygon.Segments[i];
                xprods[i] = Vector.CrossProduct(p, seg.B, seg.A);
            }

            return xprods;
        }

        #endregion


        private struct PixelComputeBuffer
        {
            public double[] CWCanGive;
            public double[] CCWCanGive;
            public double[] XProducts;
            public int Count;

            public PixelComputeBuffer(int count)
            {
                // A struct constructor must assign every field before calling an instance method,
                // so the struct is cleared before Resize fills it.
                this = default(PixelComputeBuffer);
                Resize(count);
            }

            public void Resize(int count)
            {
                CWCanGive = new double[count];
                CCWCanGive = new double[count];
                XProducts = new double[count];

                this.Count = count;
            }
        }
    }
}
