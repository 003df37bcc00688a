using System;
using System.Numerics;

namespace Geospatial.Vectors.Meshes;

public partial class HydraulicMeshComputer
{
    public partial struct CellCompute
    {
        /// <summary>
        /// Mean of the cell's face values; faces holding FaceValues.InvalidValue or NaN are left
        /// out. A cell with no usable face gets InvalidValue.
        /// </summary>
        public T Scalar_FromFaces_SimpleAverage<T>(int cIdx, Span<T> faceScalarValues) where T : unmanaged, IBinaryFloatingPointIeee754<T>
        {
            T invalid = T.CreateChecked(FaceValues.InvalidValue);
            Span<int> faces = _hmc.Cells[cIdx].Faces.Span;
            T sum = T.Zero;
            int n = 0;
            foreach (int f in faces)
            {
                T v = faceScalarValues[f];
                if (T.IsNaN(v) || v == invalid) continue;
                sum += v;
                n++;
            }
            return n == 0 ? invalid : sum / T.CreateChecked(n);
        }

        /// <summary>
        /// The face value of largest magnitude around the cell, sign kept. NaN faces are passed
        /// over; a cell whose faces are all NaN gets NaN.
        /// </summary>
        public T Scalar_FromFaces_AbsMaximum<T>(int cIdx, Span<T> faceScalarValues) where T : unmanaged, IBinaryFloatingPointIeee754<T>
        {
            Span<int> faces = _hmc.Cells[cIdx].Faces.Span;
            T best = T.NaN;
            foreach (int f in faces)
            {
                T v = faceScalarValues[f];
                if (T.IsNaN(v)) continue;
                if (T.IsNaN(best) || T.Abs(v) > T.Abs(best)) best = v;
            }
            return best;
        }
    }

    public partial struct NodeCompute
    {
        /// <summary>
        /// Mean of the values of the faces around the node, as
        /// <see cref="Vector_FromFaces_SpatialAverage(int, Span{Vector})"/> averages vectors;
        /// InvalidValue and NaN faces are left out, and a node with none left gets InvalidValue.
        /// </summary>
        public T Scalar_FromFaces_SpatialAverage<T>(int nIdx, Span<T> faceScalarValues) where T : unmanaged, IBinaryFloatingPointIeee754<T>
        {
            T invalid = T.CreateChecked(FaceValues.InvalidValue);
            FacePoint fp = _hmc.Mesh.FacePoints[nIdx];
            T sum = T.Zero;
            int n = 0;
            foreach (int f in fp.Faces)
            {
                T v = faceScalarValues[f];
                if (T.IsNaN(v) || v == invalid) continue;
                sum += v;
                n++;
            }
            return n == 0 ? invalid : sum / T.CreateChecked(n);
        }

        /// <summary>
        /// Plane fitted through the face midpoints and their values, read at the node; the
        /// regression is reset to the node for each call. InvalidValue and NaN faces are left out,
        /// and a node with none left gets InvalidValue.
        /// </summary>
        public T Scalar_FromFaces_PlanarZ<T>(int nIdx, Span<T> faceScalarValues, PlanarRegression pr) where T : unmanaged, IBinaryFloatingPointIeee754<T>
        {
            T invalid = T.CreateChecked(FaceValues.InvalidValue);
            FacePoint fp = _hmc.Mesh.FacePoints[nIdx];
            pr.Clear(fp.Point);
            foreach (int f in fp.Faces)
            {
                T v = faceScalarValues[f];
                if (T.IsNaN(v) || v == invalid) continue;
                pr.Add(_hmc.Mesh.FaceSegment(f).Midpoint(), double.CreateChecked(v));
            }
            if (pr.Count == 0) return invalid;
            return T.CreateChecked(pr.SolveZ());
        }
    }
}
