/*
 * Static abstract flags, called through a type parameter, that tell whether a state carries cell
 * area, hydraulic radius or depth, conveyance, Mannings or shear flux coefficient.
 */
namespace Geospatial.Vectors.Meshes {
    public interface IPropertyConfig {
        static abstract bool StateHasCellArea();
        static abstract bool StateHasFaceHydraulicRadius();
        static abstract bool StateHasCellHydraulicDepth();
        static abstract bool StateHasFaceHydraulicDepth();
        static abstract bool StateHasFaceConveyance();
        static abstract bool StateHasFaceMannings();
        static abstract bool StateHasFaceShearFluxCoeff();
    }
}
