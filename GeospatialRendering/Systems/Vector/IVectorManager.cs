using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Geospatial.Rasters.Convolution;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;
using Utility.Metadata;
using static Geospatial.Rendering.Systems.Vector.IVectorManager;

namespace Geospatial.Rendering.Systems.Vector;

/// <summary>
/// Contract for the vector layer of a map display: callers keep the VectorID handed back and pass
/// it to every later update, restyle, z-order, clip or delete call for that set of shapes.
/// </summary>
public interface IVectorManager {

    /// <summary>
    /// Shared ratio constant for clipping; the interface only declares it and gives it no unit.
    /// </summary>
    public const double CLIP_RATIO = 2.0;

    /// <summary>
    /// Static field on the interface, so there is one value for the whole process, not one per
    /// manager.
    /// </summary>
    public static VectorID DebugVectorID;

    #region Properties

    #region Primary Canvas Access

    /// <summary>
    /// The screen space geometry rendering stack
    /// </summary>
    ICanvas Canvas { get; }

    /// <summary>
    /// Transform values for converting from screen space coords to base coords
    /// </summary>
    Matrix3x3D TransformationFromBase { get; set; }
    /// <summary>
    /// Read-only counterpart of TransformationFromBase; callers can read it but only
    /// TransformationFromBase can be assigned.
    /// </summary>
    Matrix3x3D BaseTransform { get; }
    #endregion


    /// <summary>
    /// VectorIDCount and VectorCount are separate counts, since one VectorID can cover a whole list
    /// of shapes.
    /// </summary>
    int VectorIDCount { get; }
    int VectorCount { get; }

    #endregion


    #region Operations


    /// <summary>
    /// The center is given as a Point, in the same Point type the geometry uses.
    /// </summary>
    public void Normalize(Point center);

    /// <summary>
    /// The ids are passed by ref so each one can be filled in on first add and reused on later
    /// calls. The list is typed as object, so the caller has to sort the shapes by type.
    /// </summary>
    void AddOrUpdateVectors(IList<object> vectors,
        VectorSymbology symbology,
        ref VectorID pointsID,
        ref VectorID segmentsID,
        ref VectorID polylinesID,
        ref VectorID polygonsID,
        ref VectorID complexPolygonsID);
    /// <summary>
    /// Every AddOrUpdateVector overload takes the id by ref so the same call can either create a
    /// vector or update an existing one. The default type matches the geometry passed in.
    /// </summary>
    void AddOrUpdateVector(ref VectorID id, ILabelDefinition text, VectorSymbology symb, VectorType type = VectorType.Text);
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<ILabelDefinition> text, VectorSymbology symb, VectorType type = VectorType.Text);
    void AddOrUpdateVector(ref VectorID id, Point point, VectorSymbology symb, VectorType type = VectorType.Point);
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Point> points, VectorSymbology symb, VectorType type = VectorType.Point);
    void AddOrUpdateVector(ref VectorID id, Segment segment, VectorSymbology symb, VectorType type = VectorType.Segment);
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Segment> segments, VectorSymbology symb, VectorType type = VectorType.Segment);
    void AddOrUpdateVector(ref VectorID id, Polyline polyline, VectorSymbology symb, VectorType type = VectorType.Line);
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Polyline> polylines, VectorSymbology symb, VectorType type = VectorType.Line);
    void AddOrUpdateVector(ref VectorID id, Polygon polygon, VectorSymbology symb, VectorType type = VectorType.Polygon);
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Polygon> polygons, VectorSymbology symb, VectorType type = VectorType.Polygon);
    void AddOrUpdateVector(ref VectorID id, ComplexPolygon polygon, VectorSymbology symb, VectorType type = VectorType.ComplexPolygon);
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<ComplexPolygon> polygons, VectorSymbology symb, VectorType type = VectorType.ComplexPolygon);
    /// <summary>
    /// The Memory&lt;Point&gt; overloads default to Line, so each memory block is treated as one
    /// polyline.
    /// </summary>
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<Memory<Point>> lines, VectorSymbology symb, VectorType type = VectorType.Line);
    void AddOrUpdateVector(ref VectorID id, Memory<Point> lines, VectorSymbology symb, VectorType type = VectorType.Line);
    /// <summary>
    /// The multi-part polygons are passed in a parameter named lines, but the default type is
    /// ComplexPolygon.
    /// </summary>
    void AddOrUpdateVector(ref VectorID id, IReadOnlyList<ImmutableMultiPartPolygon> lines, VectorSymbology symb, VectorType type = VectorType.ComplexPolygon);


    #region Update Symbology Only
    /// <summary>
    /// Takes the id by ref, so the call may write back to the caller's id.
    /// </summary>
    void TryClearVector(ref VectorID id);
    /// <summary>
    /// Two delete overloads: the ref form can write back to the caller's id, while the by-value
    /// form leaves the caller's copy as it is.
    /// </summary>
    void TryDeleteVector(ref VectorID id);
    void TryDeleteVector(VectorID id);
    /// <summary>
    /// Changes only the styling; the stored geometry of the vector is left as it is.
    /// </summary>
    void TryUpdateSymbology(VectorID id, VectorSymbology symb);
    #endregion

    #region Add Overloads


    /// <summary>
    /// Each Add call returns the new VectorID; keep it for later updates and deletes.
    /// </summary>
    VectorID AddTextVector(ILabelDefinition text, VectorSymbology symbology);

    VectorID AddTextVector(IReadOnlyList<ILabelDefinition> text, VectorSymbology symbology);

    VectorID AddComplexPolygonVector(ComplexPolygon poly, VectorSymbology symbology);

    VectorID AddComplexPolygonVector(IReadOnlyList<ComplexPolygon> polygons, VectorSymbology symbology);

    // Add: points
    VectorID AddPointVector(Point point, VectorSymbology symbology);

    VectorID AddPointVector(IReadOnlyList<Point> points, VectorSymbology symbology);

    /// <summary>
    /// Overloads that take separate xs and ys lists pair the coordinates by index, so the two lists
    /// are expected to be the same length.
    /// </summary>
    VectorID AddPointVector(double x, double y, VectorSymbology symbology);

    VectorID AddPointVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology);

    /// <summary>
    /// Segments, lines and polygons can be added as point vectors, so the same coordinates can be
    /// drawn as markers.
    /// </summary>
    VectorID AddPointVector(Segment seg, VectorSymbology symbology);

    VectorID AddPointVector(IReadOnlyList<Segment> segments, VectorSymbology symbology);

    VectorID AddPointVector(Polyline pl, VectorSymbology symbology);

    VectorID AddPointVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology);

    VectorID AddPointVector(Polygon polygon, VectorSymbology symbology);

    VectorID AddPointVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology);

    // Add: segments
    VectorID AddSegmentVector(Point point, VectorSymbology symbology);

    /// <summary>
    /// A segment vector can be added from a single coordinate pair, and the segment family also
    /// accepts polylines and polygons.
    /// </summary>
    VectorID AddSegmentVector(double x, double y, VectorSymbology symbology);

    VectorID AddSegmentVector(IReadOnlyList<Point> points, VectorSymbology symbology);

    VectorID AddSegmentVector(double x1, double y1, double x2, double y2, VectorSymbology symbology);

    VectorID AddSegmentVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology);

    VectorID AddSegmentVector(Segment seg, VectorSymbology symbology);

    VectorID AddSegmentVector(IReadOnlyList<Segment> segments, VectorSymbology symbology);

    VectorID AddSegmentVector(Polyline line, VectorSymbology symbology);

    VectorID AddSegmentVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology);

    VectorID AddSegmentVector(Polygon polygon, VectorSymbology symbology);

    VectorID AddSegmentVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology);

    // Add: lines
    VectorID AddLineVector(Point point, VectorSymbology symbology);

    /// <summary>
    /// The line family accepts point input as well as polylines and polygons.
    /// </summary>
    VectorID AddLineVector(double x, double y, VectorSymbology symbology);

    VectorID AddLineVector(IReadOnlyList<Point> points, VectorSymbology symbology);

    VectorID AddLineVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology);

    VectorID AddLineVector(Polyline line, VectorSymbology symbology);

    VectorID AddLineVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology);

    VectorID AddLineVector(Polygon polygon, VectorSymbology symbology);

    VectorID AddLineVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology);

    // Add: Polygon
    VectorID AddPolygonVector(Point point, VectorSymbology symbology);

    /// <summary>
    /// The polygon family accepts points and polylines as well as polygons.
    /// </summary>
    VectorID AddPolygonVector(double x, double y, VectorSymbology symbology);

    VectorID AddPolygonVector(IReadOnlyList<Point> points, VectorSymbology symbology);

    VectorID AddPolygonVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology);

    VectorID AddPolygonVector(Polyline line, VectorSymbology symbology);

    VectorID AddPolygonVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology);

    VectorID AddPolygonVector(Polygon polygon, VectorSymbology symbology);

    VectorID AddPolygonVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology); 
    #endregion

    #region List Add
    /// <summary>
    /// Add set of vectors, populate IDs for each vector type if the set of vectors cannot be indentified as a vector type
    /// </summary>
    /// <param name="vectors"></param>
    /// <param name="symbology"></param>
    /// <param name="pointsID"></param>
    /// <param name="segmentsID"></param>
    /// <param name="polylinesID"></param>
    /// <param name="polygonsID"></param>
    void AddVectors(List<object> vectors,
                VectorSymbology symbology,
                out VectorID pointsID,
                out VectorID segmentsID,
                out VectorID polylinesID,
                out VectorID polygonsID,
                out VectorID complexPolygonsID);


    #endregion

    #region Basic Add
    /// <summary>
    /// Add one vector to existing or new layer, return new or existing ID
    /// </summary>
    /// <param name="point"></param>
    /// <param name="symbology"></param>
    /// <returns></returns>
    VectorID AddVector(Point point, VectorSymbology symbology, VectorType type = VectorType.Point);

    /// <summary>
    /// The type argument lets points be stored under another VectorType, for example as a line.
    /// </summary>
    VectorID AddVector(IReadOnlyList<Point> points, VectorSymbology symbology, VectorType type = VectorType.Point);

    VectorID AddVector(double x, double y, VectorSymbology symbology, VectorType type = VectorType.Point);

    VectorID AddVector(IReadOnlyList<double> xs, IReadOnlyList<double> ys, VectorSymbology symbology, VectorType type = VectorType.Point);

    VectorID AddVector(Segment seg, VectorSymbology symbology, VectorType type = VectorType.Segment);

    VectorID AddVector(IReadOnlyList<Segment> segments, VectorSymbology symbology, VectorType type = VectorType.Segment);

    VectorID AddVector(Polyline pl, VectorSymbology symbology, VectorType type = VectorType.Line);

    VectorID AddVector(IReadOnlyList<Polyline> lines, VectorSymbology symbology, VectorType type = VectorType.Line);

    VectorID AddVector(Polygon polygon, VectorSymbology symbology, VectorType type = VectorType.Polygon);

    VectorID AddVector(IReadOnlyList<Polygon> polygons, VectorSymbology symbology, VectorType type = VectorType.Polygon);
    #endregion

    #region Update Overloads
    // Update: complex polygons
    void UpdateComplexPolygonVector(VectorID id, ComplexPolygon polygon);

    void UpdateComplexPolygonVector(VectorID id, IReadOnlyList<ComplexPolygon> polygons);

    // Update: text
    void UpdateTextVector(VectorID id, ILabelDefinition text);

    void UpdateTextVector(VectorID id, IReadOnlyList<ILabelDefinition> text);

    // Update: points
    void UpdatePointVector(VectorID id, Point pt);

    void UpdatePointVector(VectorID id, IReadOnlyList<Point> points);

    void UpdatePointVector(VectorID id, double x, double y);

    void UpdatePointVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys);

    void UpdatePointVector(VectorID id, Segment seg);

    void UpdatePointVector(VectorID id, IReadOnlyList<Segment> segments);

    void UpdatePointVector(VectorID id, Polyline line);
    void UpdatePointVector(VectorID id, IReadOnlyList<Polyline> lines);

    void UpdatePointVector(VectorID id, Polygon polygon);

    void UpdatePointVector(VectorID id, IReadOnlyList<Polygon> polygons);

    // Update: segments
    void UpdateSegmentVector(VectorID id, Point point);

    void UpdateSegmentVector(VectorID id, IReadOnlyList<Point> points);

    void UpdateSegmentVector(VectorID id, double x, double y);

    void UpdateSegmentVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys);

    void UpdateSegmentVector(VectorID id, Segment seg);

    void UpdateSegmentVector(VectorID id, IReadOnlyList<Segment> segments);

    void UpdateSegmentVector(VectorID id, Polyline pl);

    void UpdateSegmentVector(VectorID id, IReadOnlyList<Polyline> polylines);

    void UpdateSegmentVector(VectorID id, Polygon poly);

    void UpdateSegmentVector(VectorID id, IReadOnlyList<Polygon> polygons);

    // Update: lines
    void UpdateLineVector(VectorID id, Point pt);

    void UpdateLineVector(VectorID id, IReadOnlyList<Point> points);

    void UpdateLineVector(VectorID id, double x, double y);

    void UpdateLineVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys);

    void UpdateLineVector(VectorID id, Polyline line);

    void UpdateLineVector(VectorID id, IReadOnlyList<Polyline> lines);

    void UpdateLineVector(VectorID id, Polygon polygon);

    void UpdateLineVector(VectorID id, IReadOnlyList<Polygon> polygons);

    // Update: Polygon
    void UpdatePolygonVector(VectorID id, Point point);

    void UpdatePolygonVector(VectorID id, IReadOnlyList<Point> points);

    void UpdatePolygonVector(VectorID id, double x, double y);

    void UpdatePolygonVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys);

    void UpdatePolygonVector(VectorID id, Polyline pl);

    void UpdatePolygonVector(VectorID id, IReadOnlyList<Polyline> polylines);

    void UpdatePolygonVector(VectorID id, Polygon polygon);

    void UpdatePolygonVector(VectorID id, IReadOnlyList<Polygon> polygons); 
    #endregion

    #region List Updates
    /// <summary>
    /// Update or add set of vectors
    /// </summary>
    /// <param name="vectors"></param>
    /// <param name="pointsID"></param>
    /// <param name="segmentsID"></param>
    /// <param name="polylinesID"></param>
    /// <param name="polygonsID"></param>
    void UpdateVectors(List<object> vectors,
                ref VectorID pointsID,
                ref VectorID segmentsID,
                ref VectorID polylinesID,
                ref VectorID polygonsID,
                ref VectorID complexPolygonsID);
    #region Basic Updates

    /// <summary>
    /// Update one vector to existing layer
    /// </summary>
    /// <param name="id"></param>
    /// <param name="points"></param>
    void UpdateVector(VectorID id, IReadOnlyList<Point> points);

    /// <summary>
    /// These UpdateVector overloads have no type argument, so the new geometry is stored under the
    /// type the vector already has.
    /// </summary>
    void UpdateVector(VectorID id, double x, double y);

    void UpdateVector(VectorID id, IReadOnlyList<double> xs, IReadOnlyList<double> ys);

    void UpdateVector(VectorID id, Segment seg);

    void UpdateVector(VectorID id, IReadOnlyList<Segment> segments);

    void UpdateVector(VectorID id, Polyline pl);

    void UpdateVector(VectorID id, IReadOnlyList<Polyline> lines);

    void UpdateVector(VectorID id, Polygon polygon);

    void UpdateVector(VectorID id, IReadOnlyList<Polygon> polygons);

    void UpdateVector(VectorID id, ComplexPolygon polygon);

    void UpdateVector(VectorID id, IReadOnlyList<ComplexPolygon> polygons); 
    #endregion
    #endregion
    #region Delete
    /// <summary>
    /// Deletes the vector by id; unlike TryDeleteVector it takes no ref.
    /// </summary>
    void DeleteVector(VectorID id);
    #endregion
    #endregion

    #region Pan
    /// <summary>
    /// add/subtract a delta from all vectors' x and y
    /// </summary>
    /// <remarks>
    /// Any vector whose geometry needs manipulation using this function needs to guarantee that
    /// by default their geometry is stored as regular array of screen space coordinates.
    /// If the geometry is for example kept in pixel space, some transformation needs to be done on
    /// the input values to account for that.
    /// </remarks>
    /// <param name="deltaXScreenSpace"></param>
    /// <param name="deltaYScreenSpace"></param>
    void TranslateAllVectorsDelta(double deltaXScreenSpace, double deltaYScreenSpace);
    #endregion

    #region Zoom
    /// <summary>
    /// Zoom the vector manager canvas
    /// </summary>
    /// <remarks>
    /// Scale is a value with a range of exclusive 0.0 to minimum of infinity, center is the center of zoom/screen space scaling.
    /// </remarks>
    /// <param name="centerOnScreenPixel">Center of zoom in screen space pixel coordinates</param>
    /// <param name="scale"></param>
    void Zoom(Point centerOnScreenPixel, double scale);
    #endregion

    #region Reset Transformations
    /// <summary>
    /// reset pan, or the accumulated translation applied to all vectors
    /// </summary>
    void ResetAllVectorTranslation();

    /// <summary>
    /// Reset zoom accumulation
    /// </summary>
    /// <remarks>
    /// We assume default zoom = scale of 1, no change.
    /// </remarks>
    void ResetZoom();
    #endregion

    #region Set Zindex
    /// <summary>
    /// Set specific vector Z to guarantee a draw order
    /// </summary>
    /// <remarks>
    /// Z index shouldn't be too big or too small, better to be within -10 to 10, and each zidx is specific to a VectorSourceLayer
    /// </remarks>
    /// <param name="zIdx"></param>
    void SetVectorZIndex(VectorID id, int zIdx);
    /// <summary>
    /// The Try form of SetVectorZIndex, named to match TryDeleteVector and TryClearVector.
    /// </summary>
    void TrySetVectorZIndex(VectorID id, int zIdx);
    #endregion

    #region Animate
    /// <summary>
    /// Returns an animation object that tracks the given polyline.
    /// </summary>
    PolylineVectorAnimation TrackAnimation(Polyline pl);
    #endregion

    /// <summary>
    /// Returns a new List on each call, so callers can change it without touching the manager's own
    /// state.
    /// </summary>
    List<IMetadataBase> GetMetadata();



    /// <summary>
    /// Instead of getting fixed geometry, the vector gets its data from this function, which
    /// returns object. ForceRedrawDynamicDataSourceVector redraws such a vector.
    /// </summary>
    void SetVectorDynamicDataSource(VectorID id, Func<object> dynamicDataFunc);
    void ForceRedrawDynamicDataSourceVector(VectorID id);




    /// <summary>
    /// The reason only labels why the redraw happened; the default, Unknown, is what callers get
    /// when they pass nothing.
    /// </summary>
    void RedrawAllFromCachedData(VectorManagerRedrawReason reason = VectorManagerRedrawReason.Unknown);
    /// <summary>
    /// The clip extent is set per vector as a run of points.
    /// </summary>
    void SetVectorClipExtent(VectorID id, Memory<Point> extent);
}
/// <summary>
/// Enumerates why a redraw all from cache happened
/// </summary>
public enum VectorManagerRedrawReason {
    /// <summary>
    /// The values are fixed explicitly, so they can be stored or compared as integers; keep the
    /// existing numbers when adding new ones.
    /// </summary>
    Unknown = 0,
    FinishPan = 1,
    HalfPan = 2,
    Pan = 3,
    Zoom = 4,
    FinishZoom = 5,
    SetWindow = 6
}
