/*
 * Extension helpers for 2D affine Matrix3x3D transforms whose translation sits in M13 and M23 and
 * whose uniform scale is the length of the first column. The translate, reset and scale helpers
 * reject NaN input, compose on the right and check the result's M11 for NaN before returning.
 * AsMatrix4x4 converts to a System.Numerics matrix.
 */
using System;
using System.Diagnostics.Contracts;
using System.Numerics;

namespace Geospatial.Rasters.Convolution;

public static class Matrix3x3DTransformationHelpers
{
    
    [Pure]
    public static void AssertNotNaN(this Matrix3x3D matrix)
    {
        if(Double.IsNaN(matrix.M11))
            throw new InvalidOperationException();
    }
    
    [Pure]
    public static Matrix3x3D TranslateScaleSensitiveSafe(this Matrix3x3D matrix, double deltaX, double deltaY)
    {
        if (Double.IsNaN(deltaX) || Double.IsNaN(deltaY))
            throw new InvalidOperationException();

        // The deltas are divided by the current scale because the translation is applied on the
        // right, in the matrix's own units. For an unrotated matrix the translation therefore
        // moves by exactly (deltaX, deltaY).
        ExtractScale(matrix, out var scale);
        var delta = matrix * Matrix3x3D.Translation(deltaX / scale, deltaY / scale);
        AssertNotNaN(delta);
        return delta;
    }

    [Pure]
    public static Matrix3x3D ResetTranslationSafe(this Matrix3x3D matrix)
    {
        ExtractTranslation(matrix, out var translationX, out var translationY);

        // For an unrotated matrix this zeroes the translation. Scale 2 with translation (10, 4)
        // composes with Translation(-5, -2), giving 2·(-5, -2) + (10, 4) = (0, 0).
        return TranslateScaleSensitiveSafe(matrix, -translationX, -translationY);
    }

    [Pure]
    public static Matrix3x3D ScaleSafe(this Matrix3x3D matrix, double scale, double centerX, double centerY)
    {
        if (Double.IsNaN(scale))
            throw new InvalidOperationException();

        var scaleMatrix = Matrix3x3D.Scale(scale, scale, centerX, centerY);
        var result = matrix * scaleMatrix;

        AssertNotNaN(result);
        return result;
    }

    [Pure]
    public static Matrix3x3D SetScaleSafe(this Matrix3x3D matrix, double scale, double centerX, double centerY)
    {
        ExtractScale(matrix, out var unscaledScale);

        // Scales by the ratio of target to current scale about the given center; a current scale
        // of 2 and a target of 3 give a factor of 1.5.
        var deltaScale = scale / unscaledScale;
        return ScaleSafe(matrix, deltaScale, centerX, centerY);
    }

    public static void ExtractScale(this Matrix3x3D matrix, out double scale)
    {
        // Length of the first column. For rotation θ with uniform scale s, M11 = s·cosθ and M21 =
        // s·sinθ, which gives s.
        scale = Math.Sqrt(matrix.M11 * matrix.M11 + matrix.M21 * matrix.M21);
    }

    public static void ExtractTranslation(this Matrix3x3D matrix, out double translationX, out double translationY)
    {
        // Matrix in this usage is treated as column matrix then multiplied so it is column major
        translationX = matrix.M13;
        translationY = matrix.M23;
    }
    
    /// <summary>
    /// The linear part is transposed and translation is written to M41/M42, the row System.Numerics
    /// reads; values narrow to float.
    /// </summary>
    public static Matrix4x4 AsMatrix4x4(this Matrix3x3D matrix)
    {
        // This should be column major 
        return new Matrix4x4
        {
            M11 = (float)matrix.M11, M12 = (float)matrix.M21, M13 = 0, M14 = 0,
            M21 = (float)matrix.M12, M22 = (float)matrix.M22, M23 = 0, M24 = 0,
            M31 = 0,          M32 = 0,          M33 = 1.0f,          M34 = 0,
            M41 = (float)matrix.M13, M42 = (float)matrix.M23, M43 = 0,          M44 = 1.0f
        };
    }
}
