/*
 * Chooses rounding in base 2 or base 10 steps.
 */
namespace Geospatial.Transformers {
    public enum RoundBase { 
        Base2,
        Base10
    }
}
