namespace Geospatial.Rasters.Convolution;

/// <summary>
/// A zoom and pan transform that is changed in place: it holds a Matrix3x3D, starts at the
/// identity, and applies each step through the Matrix3x3DTransformationHelpers.
/// </summary>
public class TransformationMatrix3x3D
{
    private Matrix3x3D _matrix = Matrix3x3D.Identity;

    public Matrix3x3D AsMatrix3x3() => _matrix;

    /// <summary>Scales by scale about (centerX, centerY), given before this transform.</summary>
    public void Scale(double scale, double centerX, double centerY)
    {
        _matrix = _matrix.ScaleSafe(scale, centerX, centerY);
    }

    /// <summary>Moves the output by (deltaX, deltaY), whatever the current scale.</summary>
    public void Translate(double deltaX, double deltaY)
    {
        _matrix = _matrix.TranslateScaleSensitiveSafe(deltaX, deltaY);
    }

    public void ResetTranslation()
    {
        _matrix = _matrix.ResetTranslationSafe();
    }

    public void ExtractScale(out double scale) => _matrix.ExtractScale(out scale);

    public void ExtractTranslation(out double translationX, out double translationY) =>
        _matrix.ExtractTranslation(out translationX, out translationY);
}
