/*
 * Builds and queries hydraulic lookup tables for every cell and face of a mesh. Each cell or face
 * owns a block of rows in shared flat arrays, found through a start offset and a row count.
 * ComputeSimple first samples terrain along each face for elevation, area, wetted perimeter and
 * Manning rows, then samples terrain inside each cell for elevation-volume rows, then derives
 * wetted areas and minimum elevations. Derived face tables come from separate Compute methods that
 * set the calc flags UpdateFaceONE reads. The per-step update methods keep found row offsets in
 * caller arrays so each search can resume where the last one stopped.
 */
using Geospatial.PairedData;
using Geospatial.Rasters;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Utility;
using Utility.Logging;
using Utility.Extensions;
using static Geospatial.Vectors.Mesh;
using static Geospatial.Vectors.Mesh.ErrorCodes;
using Utility.Systems;
using Utility.Progress;
using System.Diagnostics;

namespace Geospatial.Vectors.Meshes {

    /// <summary>
    /// Contains Mesh look-up tables for FaceAreaIndexes-->WSELs, WSEL --> Area, Hydraulic Depth, and Hydraulic
    /// </summary>
    public class MeshPropertyTables {

        #region Fields

        /// <summary>
        /// The mesh whose CellCount, FaceCount, faces and cached face lengths size and index every
        /// table; Subset, ShallowCopy and Clone attach a different mesh to the tables they return.
        /// </summary>
        public Mesh Mesh;

        public const bool USEPARTIALTABLES = false;
        public const bool PARTIAL_DIAGNOSTICS = false;
        public int REUSE;
        public int RECENTER;

        //Cell tables
        public int[] CellTableStart;
        /// <summary>
        /// A cell's rows sit at indexes CellTableStart[c] through CellTableStart[c] +
        /// CellTableCount[c] - 1 of the volume, elevation and wetted-area arrays. Counts are
        /// shorts, so a block holds at most 32767 rows. The lookups below assume elevation and
        /// volume both rise within a block, with volume 0 in the first row as ComputeSimple and
        /// Reduce build it.
        /// </summary>
        public short[] CellTableCount;
        public float[] CellVolumeTable;
        public float[] CellElevationTable;
        /// <summary>
        /// One value per cell and one per face, equal to the first-row elevation of each block once
        /// RebuildMinElevationsFromFullTables has run; Floodfill reads the face values.
        /// </summary>
        public float[] CellMinimumElevations;
        public float[] FaceMinimumElevations;
        /// <summary>
        /// Row i holds the plan area between volume rows i and i + 1, taken as change in volume
        /// over change in elevation; the last row holds the area used to extend volume above the
        /// table.
        /// </summary>
        public float[] CellWettedAreaTable;
        /// <summary>
        /// One sliding three-row window per cell, read and moved in place by UpdateCellPartial and
        /// UpdateCellWindow.
        /// </summary>
        private PartialCellProps[] _partialCellProps;

        //Face tables
        public int[] FaceTableStart;
        /// <summary>
        /// Face rows use the same start/count layout as cell rows, and every per-row face array,
        /// including derived tables such as conveyance and friction, is indexed by the same flat
        /// positions.
        /// </summary>
        public short[] FaceTableCount;
        public float[] FaceAreaTable;
        public float[] FaceElevationTable;
        public float[] FaceWettedPerimeterTable;
        public float[] FaceHydraulicRadiusTable;
        public float[] FaceHydraulicDepthTable;
        public float[] FaceConveyanceTable;
        /// <summary>
        /// The A and B arrays of conveyance, bed friction and shear flux hold one intercept (A) and
        /// one slope (B) per face, so A + B × wsel continues the matching transformed row table
        /// above its last row.
        /// </summary>
        public float[] FaceConveyanceA;
        public float[] FaceConveyanceB;
        public float[] FaceMeanElevation;
        public float[] FaceManningsTable;
        public float[] FaceBedFrictVarTable;
        public float[] FaceBedFrictVarA;
        public float[] FaceBedFrictVarB;
        public float[] FaceShearFluxVarTable;
        public float[] FaceShearFluxVarA;
        public float[] FaceShearFluxVarB;
        /// <summary>
        /// Written to every face's friction output when SetConstBedFrictCoeff has selected it in
        /// place of the bed friction table.
        /// </summary>
        public double ConstBedFrictionCoeff;

        //Which face properties are computed
        public bool calcFaceWettedPerimeter;
        /// <summary>
        /// UpdateFaceONE checks these flags before reading each derived table; each Compute method
        /// sets its own flag, and the bed friction table and the constant coefficient clear each
        /// other's flag.
        /// </summary>
        public bool calcFaceConveyance;
        public bool calcFaceHydrRadius;
        public bool calcFaceHydrDepth;
        public bool calcFaceManning;
        public bool calcFaceBedFrictCoeff;
        public bool calcFaceShearFluxCoeff;
        public bool calcConstBedFrictCoeff;

        #endregion

        #region Static Constructors

        //----------------- STATIC CONSTRUCTORS ---------------


        /// <summary>
        /// Computes the table for a given mesh, given the settings in meshOpts and the terrain and landcover rasters
        /// </summary>
        /// <returns>Success, true or false</returns>
        public static OperationResult ComputeFrom(Mesh mesh, IResample<float> elevations, IResample<float> nValues, PropertyTableOptions opts, out MeshPropertyTables tables, ProgressReporter pr = null) {
            return ComputeSimple(mesh, elevations, nValues, opts, out tables, pr);
        }


        /// <summary>
        /// Initializes an empty MeshTable that is not fit for WSEL lookups
        /// </summary>
        public static MeshPropertyTables CreateEmpty(Mesh mesh) {
            int cellPropCount = mesh.CellCount;
            int facePropCount = mesh.FaceCount;
            // Only start and count arrays are allocated, all zero, so every cell and face points
            // at an empty block; the value arrays stay null until InitCellTables, InitFaceTables
            // or another assignment fills them.
            var Tables = new MeshPropertyTables(mesh);
            Tables.CellTableStart = new int[mesh.CellCount];
            Tables.CellTableCount = new short[mesh.CellCount];
            Tables.FaceTableStart = new int[mesh.FaceCount];
            Tables.FaceTableCount = new short[mesh.FaceCount];
            return Tables;
        }


        /// <summary>
        /// Assuming the mesh already has profiles, tries to compute Minimum elevations, stores in the tables.
        /// ADVANCED: The returns object is incomplete (it is just to test for some other logic)
        /// </summary>
        public static MeshPropertyTables DebugAssignMinElevations(Mesh mesh, float elev) {
            // Fills only the per-cell and per-face minimum arrays with one constant, for example
            // elev 10 on a four-cell mesh gives 10, 10, 10, 10; the row tables stay null, so only
            // code that reads the minimum arrays, such as Floodfill, can use the result.
            var tables = CreateEmpty(mesh);
            tables.CellMinimumElevations = Enumerable.Repeat(elev, mesh.CellCount).ToArray();
            tables.FaceMinimumElevations = Enumerable.Repeat(elev, mesh.FaceCount).ToArray();
            return tables;
        }

        #endregion

        #region Simple Tables

        private static OperationResult ComputeSimple(Mesh mesh, IResample<float> elevations, IResample<float> nValues, PropertyTableOptions opts, out MeshPropertyTables tables, ProgressReporter pr = null) {
            // A null reporter is replaced so that the progress and cancel checks below need no
            // null tests.
            if (pr == null) pr = ProgressReporter.None();
            Stopwatch s = Stopwatch.StartNew();
            // tables is assigned before any work, so even a failed or cancelled build hands back a
            // partly filled object through the out parameter.
            tables = CreateEmpty(mesh);

            //Face tables, first computing profiles.
            int facePropCount = 0;
            // Profiles are kept per face during the first pass because the flat face arrays cannot
            // be sized until facePropCount, the sum of every face's row count, is known.
            HydraulicProfile[] faceProfile = new HydraulicProfile[mesh.FaceCount];
            //metadata
            float[] manningProfiles = new float[mesh.FaceCount];

            pr.ReportMessage("Sampling Face Profiles...");
            ProgressReporter stepPr = pr.WithProgressModifier(0, 0.33f);
            for (int fIdx = 0; fIdx < mesh.FaceCount; fIdx++) {
                Polyline polyline = mesh.FacePolyline(fIdx);
                double totalLength = polyline.Length;
                // Densify is given a spacing of totalLength / SampledPointsPerFace, which is 5 for
                // a 100-unit face with 20 points per face.
                polyline.Densify(totalLength / opts.SampledPointsPerFace);

                //Find rasterPts with corresponding elevations.
                Point[] rasterPts = polyline.Points.ToArray();
                float[] rasterPtElev = elevations.SamplePoints(rasterPts);

                //quick fix to get segment distances.
                double[] cumulativeLengths = polyline.CumulativeSegmentLengths();

                ProfileBuilder profBuilder = new ProfileBuilder();
                // Station j is the distance along the polyline to point j: 0 for the first point,
                // otherwise cumulativeLengths[j - 1]. Points whose sample equals -9999, the same
                // value handed to Histogram.ComputeFrom below, are skipped, so a profile can have
                // gaps but still keeps true stations.
                for (int j = 0; j < polyline.Count; j++) {
                    double L;
                    if (j == 0) L = 0.0f;
                    else { L = cumulativeLengths[j - 1]; }
                    if (rasterPtElev[j] != -9999f) {
                        profBuilder.Add(L, rasterPtElev[j]);
                    }
                }
                // A face with every sample skipped stops the whole build, and the failure carries
                // the face midpoint for the terrain-missing message.
                if (profBuilder.PointCount == 0) {
                    //We constructed no profile. This may occur at the very edge of the mesh if the mesh went outside the terrain file.
                    return OperationResult.Fail(PropertyTableErrors.GetTerrainMissing(polyline.MidPointOnPolyline().Point));
                }

                profBuilder.FilterSelf(opts.FaceProfileFilterTolerance);

                Point midPoint = polyline.PointAtFraction(0.5).Point;
                // One Manning's n is sampled at the face midpoint and copied into every row of
                // that face below, so n does not change with stage within a face table.
                float manningProfile = nValues.SamplePoint(midPoint);
                manningProfiles[fIdx] = manningProfile;
                //Build the profile, convert to a properties table
                var FaceProps = new HydraulicProfile(profBuilder, opts.FaceAreaElevFilterTolerance, opts.FaceAreaConveyanceRatio, opts.FaceLaminarDepthTolerance);
                faceProfile[fIdx] = FaceProps;

                //Present the number of face points
                facePropCount += FaceProps.HydrProp.Length;
                // Progress is reported every 100 faces; a cancel request returns null instead of a
                // result, and the tables stay partly built.
                if (fIdx % 100 == 0) stepPr.ReportProgressFraction(fIdx, mesh.FaceCount);
                if (stepPr.CancelRequested) return null;
            }
            stepPr.ReportProgress(100);
            pr.ReportMessage("Face profile cut: " + s.Elapsed.ToString());
            s.Restart();
            pr.ReportMessage("Building Face Tables...");
            // Allocates area, elevation, Manning, wetted perimeter and hydraulic radius arrays of
            // the summed row count; the hydraulic radius array stays zero until
            // ComputeFaceHydraulicRadiusTables fills it.
            tables.InitFaceTables(facePropCount);
            //build Face tables from profiles
            int fListIdx = 0;
            for (int fIdx = 0; fIdx < mesh.FaceCount; fIdx++) {
                HydraulicProperties[] hydrProfile = faceProfile[fIdx].HydrProp;

                // Faces are packed back to back in face order: faces of 3, 5 and 4 rows get starts
                // 0, 3 and 8, and facePropCount is 12. The cast to short requires each profile to
                // stay below 32768 rows.
                short pCount = (short)hydrProfile.Length;
                tables.FaceTableStart[fIdx] = fListIdx;
                tables.FaceTableCount[fIdx] = pCount;
                for (int i = 0; i < pCount; i++) {
                    HydraulicProperties props = hydrProfile[i];
                    tables.FaceAreaTable[fListIdx + i] = (float)props.Area;
                    tables.FaceElevationTable[fListIdx + i] = (float)props.Elevation;
                    tables.FaceWettedPerimeterTable[fListIdx + i] = (float)props.WettedPerimeter;
                    tables.FaceManningsTable[fListIdx + i] = manningProfiles[fIdx];   
                }
                fListIdx += pCount;
            }

            pr.ReportMessage("Face profile computed props: " + s.Elapsed.ToString());
            s.Restart();


            #region Cell table
            //Now we go for the cells.
            pr.ReportMessage("Sampling Cell Elevations...");
            // Cell sampling reports through its own sub-reporter built with a different offset and
            // scale from the face pass.
            stepPr = pr.WithProgressModifier(33, 0.67f);
            int cellCount = 0;
            Profile[] cellProfiles = new Profile[mesh.CellCount];
            // One buffer is reused for every cell's raster samples and only ever grows; each cell
            // works on the first spd.CellCount entries of it.
            float[] sampledElevations = new float[opts.SampledPointsPerCell];
            for (int cIdx = 0; cIdx < mesh.CellCount; cIdx++) {
                Cell cell = mesh.Cells[cIdx];
                // FaceMinElevation reads the packed face arrays, so the face pass has to be
                // complete before this loop starts.
                if (mesh.CellIsVirtual(cIdx)) {
                    // A virtual cell outside the perimeter covers no terrain: one row, volume 0 at
                    // the minimum elevation of its face.
                    var virtualRow = new ProfileBuilder();
                    virtualRow.Add(0.0, tables.FaceMinElevation(cell.Faces[0]));
                    cellProfiles[cIdx] = virtualRow.Build();
                    cellCount += 1;
                    continue;
                }
                Extent extent = mesh.CellExtent(cIdx);

                //This returns actual samples, at non-subpixel resolution.
                RasterDefinition spd = RasterDefinition.ComputeBoundingRaster(extent, opts.SampledPointsPerCell);
                Polygon polygon = mesh.CellPolygon(cIdx);
                double polygonArea = polygon.Area;
                if (polygonArea <= 0) {
                    //Should be a polygon, but we have a bad cell, from invalid arc-node geometry.
                    return OperationResult.Fail(Mesh.ErrorCodes.GetBadCellPolygon(cIdx, mesh.CellCenters[cIdx]));
                }

                //Sample in the raster 
                if (spd.CellCount > sampledElevations.Length) sampledElevations = new float[spd.CellCount]; //Always increases in size, but we don't need it to decrease in size ever, so it's fine.
                // The slice limits Resample and the histogram to this cell's sample count, even
                // when the shared buffer is still larger from an earlier cell.
                Memory<float> spElev = sampledElevations.AsMemory()[..spd.CellCount];
                elevations.Resample(new ResampleArgs(spd), spElev);
                
                //Exit early if Histogram is just null - this probably is out of bounds, failure, do not read any terrain.
                Histogram hist = Histogram.ComputeFrom(spElev, spd, polygon, opts.BinsPerCell, -9999f);
                if (hist.IsNull()) {
                    return OperationResult.Fail(PropertyTableErrors.GetTerrainMissing(mesh.CellCenters[cIdx]));
                }

                ProfileBuilder profBuilder = new ProfileBuilder();
                // A flat cell gets two rows, volume 0 at the bin center and 0.1 × area at 0.1
                // higher, so their slope deltaV / deltaY equals the polygon area; area 400 at
                // elevation 50 gives rows (0, 50) and (40, 50.1).
                if (hist.IsSingleValue()) {
                    //Special treatment for single value cells
                    double minMaxEst = hist.BinCenter(0);
                    profBuilder.Add(0.0f, minMaxEst);
                    profBuilder.Add(0.1 * polygonArea, minMaxEst + 0.1);
                } else {

                    double binMinimum = hist.Minimum;
                    // cs pairs each elevation (Y) with the wetted sample area at that elevation
                    // (X). Scaling by polygonArea / cs.Last().X makes the top area equal the true
                    // polygon area; a sampled total of 420 against a polygon of 400 scales every X
                    // by 400/420.
                    PointCollection cs = hist.ComputeCumulativeValues(); //this is arc-units squared
                    double fractionOfPolygon = polygonArea / cs.Last().X; //For edge effects, difference between polygon Area and sample area.
                    cs.RatioX(fractionOfPolygon);
                    profBuilder.Add(0.0, binMinimum);
                    double sumAreaTimesHypsDz = 0.0;
                    // Volume is accumulated by the trapezoid rule, adding the mean of two
                    // neighbouring wetted areas times their elevation step. Areas 0, 50 and 100 at
                    // 10, 11 and 12 give rows (0, binMinimum), (25, 11) and (100, 12).
                    for (int i = 1; i < cs.Count; i++) {
                        //Note Not Fortran, first value here is "1" not "0"
                        double avgWettedArea = 0.5 * (cs[i - 1].X + cs[i].X);
                        double dh = cs[i].Y - cs[i - 1].Y; //difference in stage/water surface elevation in the ring.
                        sumAreaTimesHypsDz += (dh) * (avgWettedArea);
                        profBuilder.Add(sumAreaTimesHypsDz, cs[i].Y);
                    }

                    if (opts.CellVolumeFilterTolerance > 0) profBuilder.FilterSelf(opts.CellVolumeFilterTolerance);
                    if (opts.CellMinAreaFraction > 0) {
                        double minDepth = polygonArea * opts.CellMinAreaFraction;
                        for (int i = 1; i < profBuilder.PointCount; i++) {
                            double u = profBuilder.X[i] / (profBuilder.Y[i] - profBuilder.Y[0]);

                        }

                    }

                    if (opts.UseSimpleTables) { throw new NotImplementedException("UseSimpleTables"); }
                }

                //We have a issue with our cell count being problematic.
                //But, it is possible that an arc has terrain above the property tables in this calculation.
                double minFaceElevation = Double.MaxValue;
                Span<int> fIndexes = cell.Faces.Span;
                for (int i = 0; i < fIndexes.Length; i++) {
                    int fIdx = fIndexes[i];
                    minFaceElevation = Math.Min(minFaceElevation, tables.FaceMinElevation(fIdx));
                }
                // The first row is lowered to the lowest face minimum around the cell, so the cell
                // bottom is never above the bottom of a face it connects to: a cell starting at
                // 101.2 with a face bottom at 100.8 starts at 100.8, still at volume 0.
                if (minFaceElevation < profBuilder.Y[0])
                    profBuilder.Y[0] = minFaceElevation;

                cellProfiles[cIdx] = profBuilder.Build();
                // cellCount counts rows, not cells, and sizes the flat cell arrays; a virtual cell
                // adds one row.
                cellCount += profBuilder.PointCount;
                if (cIdx % 100 == 0) stepPr.ReportProgressFraction(cIdx, mesh.CellCount);
                if (stepPr.CancelRequested) return null;
            }
            stepPr.ReportProgress(100);

            #endregion
        
            //Build the cell from the profiles
            tables.InitCellTables(cellCount);
            // Cells are packed in cell order exactly as the faces were, with each start the
            // running sum of earlier row counts.
            pr.ReportMessage("Building Cell Tables...");
            fListIdx = 0;
            for (int cIdx = 0; cIdx < mesh.CellCount; cIdx++) {
                Profile prof = cellProfiles[cIdx];

                int pCount = prof.PointCount;
                tables.CellTableStart[cIdx] = fListIdx;
                tables.CellTableCount[cIdx] = (short)pCount;
                for (int i = 0; i < pCount; i++) {
                    float V = (float)prof.X[i];
                    float el = (float)prof.Y[i];
                    tables.CellVolumeTable[fListIdx + i] = V;
                    tables.CellElevationTable[fListIdx + i] = el;
                }
                fListIdx += pCount;
            }

            #region Other Cell Properties
            s.Restart();
            pr.ReportMessage("Computing other Cell Properties...");
            //We compute surface areas. This doesn't happen in the above logic, deltaY / deltaV is simple and accruate for volume, but not for area.
            tables.ComputeCellWettedAreaTables();
            pr.ReportProgress(100);
            pr.ReportMessage("Computed Property Tables");            
            // Minimum elevations are read from the first row of each finished block, so this has
            // to follow both packing loops.
            tables.RebuildMinElevationsFromFullTables();
            #endregion

            // true is returned as the success OperationResult that ComputeFrom passes on.
            return true; //Success
        }

        /// <summary>
        /// Converts a full set of hydraulic properties into a minimal set of hydraulic properties, which doesn't require RAS Mapper computation,
        /// but provides proper cell and face minimum elevations.
        /// </summary>
        /// <returns>Tables which represent the minimum properties needed for RAS Mapper.</returns>
        public static MeshPropertyTables Reduce(MeshPropertyTables src) {
            // Every cell and face keeps at most one row, so start i equals i and each flat array
            // has one slot per cell or face. A cell row keeps the source bottom elevation with
            // volume 0 and the source top wetted area, the area that extends volume above the
            // table.
            MeshPropertyTables tables = CreateEmpty(src.Mesh);
            tables.InitCellTables(tables.Mesh.CellCount);

            for (int i = 0; i < tables.Mesh.CellCount; i++) {
                int start = src.CellTableStart[i];
                short count = src.CellTableCount[i];
                int end = start + count - 1;

                tables.CellTableStart[i] = i;
                // A cell whose source block is empty keeps count 0, and its slot stays 0 in every
                // cell array.
                if (count == 0) {
                    tables.CellTableCount[i] = 0;
                } else {
                    tables.CellTableCount[i] = 1;
                    tables.CellElevationTable[i] = src.CellElevationTable[start];
                    tables.CellVolumeTable[i] = 0;
                    tables.CellWettedAreaTable[i] = src.CellWettedAreaTable[end];
                }
            }


            tables.InitFaceTables(tables.Mesh.FaceCount);
            for (int i = 0; i < tables.Mesh.FaceCount; i++) {
                tables.FaceTableStart[i] = i;
                tables.FaceTableCount[i] = 1;
                int start = src.FaceTableStart[i];
                short count = src.FaceTableCount[i];
                int end = start + count - 1;

                // The face row keeps the source bottom elevation with area and hydraulic radius 0,
                // while wetted perimeter and Manning's n come from the top source row.
                tables.FaceElevationTable[i] = src.FaceElevationTable[start];
                tables.FaceAreaTable[i] = 0;
                tables.FaceHydraulicRadiusTable[i] = 0;
                tables.FaceWettedPerimeterTable[i] = src.FaceWettedPerimeterTable[end];
                tables.FaceManningsTable[i] = src.FaceManningsTable[end];
            }

            // Each face bottom is raised to the higher bottom of the cells on its sides, and cellB
            // below 0 marks a face with a cell on one side only; a face at 99 between cells at 100
            // and 101 ends at 101.
            for (int i = 0; i < tables.Mesh.FaceCount; i++) {
                Face f = tables.Mesh.Faces[i];
                int fTblIdx = tables.FaceTableStart[i];
                float fReducedElev = tables.FaceElevationTable[fTblIdx];
                fReducedElev = Math.Max(fReducedElev, tables.CellElevationTable[tables.CellTableStart[f.cellA]]);
                if (f.cellB >= 0) {
                    fReducedElev = Math.Max(fReducedElev, tables.CellElevationTable[tables.CellTableStart[f.cellB]]);
                }
                tables.FaceElevationTable[fTblIdx] = fReducedElev;
            }

            return tables;
        }

        /// <summary>
        /// WARNING: srcFaceIdx - meaning, fIdx = 0, faceMapping[fIdx].Item1 MUST goto the correct SOURCE face.
        /// Mapping is Destination --> Source
        /// Tables for subsetMesh - meaning only entries with mappings. This is used for clipping - a mesh
        /// that doesn't have all cells can use this to build the tables without the mesh
        /// </summary>
        public MeshPropertyTables Subset(Mesh subsetMesh, int[] cellMapping, Tuple<int, int>[] faceMapping) {
            // No rows are copied: ShallowCopy shares the source's value arrays, and each
            // destination start/count pair is taken from its mapped source cell or face, so edits
            // to values through either object show in both.
            MeshPropertyTables ret = ShallowCopy(subsetMesh);
            for (int i = 0; i < cellMapping.Length; i++) {
                int cIdx = cellMapping[i];
                ret.CellTableStart[i] = this.CellTableStart[cIdx];
                ret.CellTableCount[i] = this.CellTableCount[cIdx];
            }
            for (int i = 0; i < faceMapping.Length; i++) {
                int j = faceMapping[i].Item1;
                ret.FaceTableStart[i] = this.FaceTableStart[j];
                ret.FaceTableCount[i] = this.FaceTableCount[j];
            }
            return ret;
        }




       
        public void InitFaceTables(int totalFacePropCount) {
            // Reallocates, so earlier values in these five arrays are dropped; other face arrays
            // keep their old contents and sizes.
            this.FaceAreaTable = new float[totalFacePropCount];
            this.FaceElevationTable = new float[totalFacePropCount];
            this.FaceManningsTable = new float[totalFacePropCount];
            this.FaceWettedPerimeterTable = new float[totalFacePropCount];
            this.FaceHydraulicRadiusTable = new float[totalFacePropCount];
        }
        public void InitCellTables(int totalCellPropCount) {
            // Reallocates the volume, elevation and wetted-area arrays at the given row count;
            // their old contents are dropped.
            this.CellVolumeTable = new float[totalCellPropCount];
            this.CellElevationTable = new float[totalCellPropCount];
            this.CellWettedAreaTable = new float[totalCellPropCount];
        }
        #endregion

        #region IO
        /// <summary>
        /// Fifteen buffers are written in a fixed order that the reading Stream overload reads back
        /// in the same order, so adding, removing or reordering one here needs the same change
        /// there. Derived face tables and the calc flags are not written.
        /// </summary>
        public void Stream(BinaryWriter bw) {
            bw.WriteBuffer(CellTableStart.AsMemory());
            bw.WriteBuffer(CellTableCount.AsMemory());
            bw.WriteBuffer(CellVolumeTable.AsMemory());
            bw.WriteBuffer(CellElevationTable.AsMemory());
            bw.WriteBuffer(CellMinimumElevations.AsMemory());
            bw.WriteBuffer(FaceMinimumElevations.AsMemory());
            bw.WriteBuffer(CellWettedAreaTable.AsMemory());
            bw.WriteBuffer(FaceTableStart.AsMemory());
            bw.WriteBuffer(FaceTableCount.AsMemory());
            bw.WriteBuffer(FaceAreaTable.AsMemory());
            bw.WriteBuffer(FaceElevationTable.AsMemory());
            bw.WriteBuffer(FaceWettedPerimeterTable.AsMemory());
            bw.WriteBuffer(FaceHydraulicRadiusTable.AsMemory());
            bw.WriteBuffer(FaceMeanElevation.AsMemory());
            bw.WriteBuffer(FaceManningsTable.AsMemory());
        }
        public static MeshPropertyTables Stream(BinaryReader br, Mesh m) {
            // The mesh comes from the caller rather than the stream, and the arrays are taken as
            // read, so it has to be the mesh the tables were built for.
            MeshPropertyTables tables = new MeshPropertyTables(m);
            tables.CellTableStart = br.ReadBuffer<int>();
            tables.CellTableCount = br.ReadBuffer<short>();
            tables.CellVolumeTable = br.ReadBuffer<float>();
            tables.CellElevationTable = br.ReadBuffer<float>();
            tables.CellMinimumElevations = br.ReadBuffer<float>();
            tables.FaceMinimumElevations = br.ReadBuffer<float>();
            tables.CellWettedAreaTable = br.ReadBuffer<float>();

            tables.FaceTableStart = br.ReadBuffer<int>();
            tables.FaceTableCount = br.ReadBuffer<short>();
            tables.FaceAreaTable = br.ReadBuffer<float>();
            tables.FaceElevationTable = br.ReadBuffer<float>();
            tables.FaceWettedPerimeterTable = br.ReadBuffer<float>();
            tables.FaceHydraulicRadiusTable = br.ReadBuffer<float>();
            tables.FaceMeanElevation = br.ReadBuffer<float>();
            tables.FaceManningsTable = br.ReadBuffer<float>();
            return tables;
        }
        #endregion


        #region Basic Operations
        /// <summary>
        /// Only sets the mesh; instances come from the static builders, Stream, Clone and
        /// ShallowCopy.
        /// </summary>
        private MeshPropertyTables(Mesh m) {
            this.Mesh = m;
        }

        /// <summary>
        /// Copies all the values and references into a new MeshPropertyTables 
        /// </summary>
        public MeshPropertyTables Clone(Mesh withMesh, int[] cellTableStart = null, short[] cellTableCount = null, int[] faceTableStart = null, short[] faceTableCount = null) {
            // Each listed array is copied with ToArray, so the clone owns its data, and a null
            // array stays null. Passed start or count arrays replace the source's and are copied
            // too. Derived face tables (hydraulic depth, conveyance, friction, shear) and the calc
            // flags are not carried over.
            var tables = new MeshPropertyTables(withMesh);

            tables.CellTableStart = (cellTableStart ?? this.CellTableStart)?.ToArray();
            tables.CellTableCount = (cellTableCount ?? this.CellTableCount)?.ToArray();
            tables.CellVolumeTable = this.CellVolumeTable?.ToArray();
            tables.CellElevationTable = this.CellElevationTable?.ToArray();
            tables.CellMinimumElevations = this.CellMinimumElevations?.ToArray();
            tables.FaceMinimumElevations = this.FaceMinimumElevations?.ToArray();
            tables.CellWettedAreaTable = this.CellWettedAreaTable?.ToArray();

            tables.FaceTableStart = (faceTableStart ?? this.FaceTableStart)?.ToArray();
            tables.FaceTableCount =( faceTableCount ?? this.FaceTableCount)?.ToArray();
            tables.FaceAreaTable = this.FaceAreaTable?.ToArray();
            tables.FaceElevationTable = this.FaceElevationTable?.ToArray();
            tables.FaceWettedPerimeterTable = this.FaceWettedPerimeterTable?.ToArray();
            tables.FaceHydraulicRadiusTable = this.FaceHydraulicRadiusTable?.ToArray();
            tables.FaceMeanElevation = this.FaceMeanElevation?.ToArray();
            tables.FaceManningsTable = this.FaceManningsTable?.ToArray();
            return tables;
        }

        /// <summary>
        /// Where needed, copies references to the existing arrays.
        /// </summary>
        public MeshPropertyTables ShallowCopy(Mesh withMesh) {
            int cellCount = withMesh.CellCount;
            int faceCount = withMesh.FaceCount;
            // The new start and count arrays are sized for the new mesh and all zero, while every
            // value array is the source's own instance, so writing values through either object
            // changes both.
            var tables = new MeshPropertyTables(withMesh);
            tables.CellTableStart = new int[cellCount]; //This is useful to have for the crop functions. In other cases, might fail, so we do the extra work.
            tables.CellTableCount = new short[cellCount]; //It would be easy to deduce the count from the next value. 
            tables.CellVolumeTable = this.CellVolumeTable;
            tables.CellElevationTable = this.CellElevationTable;
            tables.CellMinimumElevations = this.CellMinimumElevations;
            tables.FaceMinimumElevations = this.FaceMinimumElevations;
            tables.CellWettedAreaTable = this.CellWettedAreaTable;

            tables.FaceTableStart = new int[faceCount];
            tables.FaceTableCount = new short[faceCount];
            tables.FaceAreaTable = this.FaceAreaTable;
            tables.FaceElevationTable = this.FaceElevationTable;
            tables.FaceWettedPerimeterTable = this.FaceWettedPerimeterTable;
            tables.FaceHydraulicRadiusTable = this.FaceHydraulicRadiusTable;
            tables.FaceMeanElevation = this.FaceMeanElevation;
            tables.FaceManningsTable = this.FaceManningsTable;
            return tables;
        }


        #endregion

        #region Short Cuts and stats calls

        /// <summary>
        /// Ensures CellMinimumElevations and FaceMinimumElevations match the results of CellMinElevation and FaceMinElevation
        /// </summary>
        public void RebuildMinElevationsFromFullTables() {
            // The minimum arrays are reallocated only when missing or sized for another mesh; each
            // entry then takes the first row of its block, so a cell with rows at 100.5, 101 and
            // 102 gets 100.5.
            if (CellMinimumElevations == null || CellMinimumElevations.Length != Mesh.CellCount) {
                CellMinimumElevations = new float[Mesh.CellCount];
            }
            
            if (FaceMinimumElevations == null || FaceMinimumElevations.Length != Mesh.FaceCount) {
                FaceMinimumElevations = new float[Mesh.FaceCount];
            }

            for (int i = 0; i < Mesh.CellCount; i++) {
                CellMinimumElevations[i] = this.CellElevationTable[CellTableStart[i]];
            }

            for (int i = 0; i < Mesh.FaceCount; i++) {
                FaceMinimumElevations[i] = this.FaceElevationTable[FaceTableStart[i]];
            }
        }


        /// <summary>
        /// In cases, most ever, where the start indexes have proven reliable, this method recomputes the count of the property arrays.
        /// </summary>
        public void RebuildTableCountsFromStarts() {
            if (CellTableStart == null || FaceTableStart == null) throw new Exception("TableStarts not initialized.");
            if (CellTableCount == null || CellTableCount.Length != CellTableStart.Length) {
                CellTableCount = new short[CellTableStart.Length];
            }
            if (FaceTableCount == null || FaceTableCount.Length != FaceTableStart.Length) {
                FaceTableCount = new short[FaceTableStart.Length];
            }

            // Each count is the gap to the next start, and the last block runs to the end of its
            // value array: starts 0, 3 and 8 with 12 face rows give counts 3, 5 and 4. This holds
            // only for blocks packed in index order with no gaps, as ComputeSimple lays them out.
            for (int cIdx = 0; cIdx < CellTableStart.Length - 1; cIdx++) {
                CellTableCount[cIdx] = (short)(CellTableStart[cIdx + 1] - CellTableStart[cIdx]);
            }
            CellTableCount[CellTableCount.Length - 1] = (short)(CellVolumeTable.Length - CellTableStart[CellTableStart.Length - 1]);


            for (int fIdx = 0; fIdx < FaceTableStart.Length - 1; fIdx++) {
                FaceTableCount[fIdx] = (short)(FaceTableStart[fIdx + 1] - FaceTableStart[fIdx]);
            }
            FaceTableCount[FaceTableCount.Length - 1] = (short)(FaceAreaTable.Length - FaceTableStart[FaceTableStart.Length - 1]);
        }

        #region Alternative Data Access Methods

        /// <summary>
        /// Both read the first, lowest row of a block straight from the row tables rather than the
        /// cached minimum arrays, so they follow any change to the rows.
        /// </summary>
        public float FaceMinElevation(int fIdx) {
            return FaceElevationTable[FaceTableStart[fIdx]];
        }
        public float CellMinElevation(int cIdx) {
            return CellElevationTable[CellTableStart[cIdx]];
        }
        /// <summary>
        /// Builds a fresh array with one entry per cell start, each taken from the row tables.
        /// </summary>
        public float[] AllCellMinimumElevations() {
            float[] ret = new float[CellTableStart.Length];
            for (int i = 0; i < ret.Length; i++) {
                ret[i] = this.CellMinElevation(i);
            }
            return ret;
        }
        #endregion
        #endregion

        #region Compute Table Tasks
        public void ComputeCellWettedAreaTables() {
            if (CellWettedAreaTable == null || CellWettedAreaTable.Length != CellVolumeTable.Length) {
                CellWettedAreaTable = new float[CellVolumeTable.Length];
            }

            // Row i - 1 gets the slope deltaV / deltaY of the segment above it, and the last row
            // gets the larger of the last slope and the polygon area. Volumes 0, 10, 40 at 100,
            // 101, 102 in a cell of area 35 give 10, 30, 35; a one-row cell gets just the polygon
            // area.
            for (int cIdx = 0; cIdx < Mesh.CellCount; cIdx++) {
                int start = CellTableStart[cIdx];
                int n = CellTableCount[cIdx];
                if (n != 0) {
                    double lastSurface = 0;
                    for (int i = start + 1; i < start + n; i++) {
                        double deltaV = CellVolumeTable[i] - CellVolumeTable[i - 1];
                        double deltaY = CellElevationTable[i] - CellElevationTable[i - 1];
                        lastSurface = deltaV / deltaY;
                        CellWettedAreaTable[i - 1] = (float)lastSurface;
                    }
                    CellWettedAreaTable[start + n - 1] = (float)Math.Max(lastSurface, Mesh.CellPolygonArea(cIdx));
                }
            }
        }

        public void ComputeFaceHydraulicDepthTables() {
            this.calcFaceHydrDepth = true;
            // Each row's depth is area over top width, where top width is the area slope to the
            // next row, or the face length for the last row; the first row is set to 0. Areas 0,
            // 20, 60 at 10, 11, 12 on a 50-long face give 0, 20/40 = 0.5 and 60/50 = 1.2.
            FaceHydraulicDepthTable = new float[FaceAreaTable.Length];
            for (int fIdx = 0; fIdx < Mesh.FaceCount; fIdx++) {
                int start = FaceTableStart[fIdx];
                int end = start + FaceTableCount[fIdx];
                FaceHydraulicDepthTable[start] = 0;
                for (int i = start + 1; i < end; i++) {
                    float topWidth = ComputeFaceWettedTopWidthTableOne(fIdx, i);
                    FaceHydraulicDepthTable[i] = FaceAreaTable[i] / topWidth;
                }
            }
        }

        public void ComputeFaceHydraulicRadiusTables() {
            this.calcFaceHydrRadius = true;
            FaceHydraulicRadiusTable = new float[FaceAreaTable.Length];
            // Every row after the first gets area over wetted perimeter, so area 30 and perimeter
            // 12 give 2.5.
            for (int fIdx = 0; fIdx < Mesh.FaceCount; fIdx++) {
                int start = FaceTableStart[fIdx];
                int n = FaceTableCount[fIdx];
                FaceHydraulicRadiusTable[start] = 0; //Oddly, the Mesh Settings Debugging (Fortran) file doesn't do anything with line one. Doesn't matter.
                for (int i = start + 1; i < start + n; i++) {
                    FaceHydraulicRadiusTable[i] = FaceAreaTable[i] / FaceWettedPerimeterTable[i];
                }
            }
        }

        public void ComputeFaceBedFrictVariableTable(Mesh mesh, double gravity, double nSItoUnits, double dzMin) {
            this.calcFaceBedFrictCoeff = true;
            this.calcConstBedFrictCoeff = false;
            this.FaceBedFrictVarTable = new float[this.FaceAreaTable.Length];
            this.FaceBedFrictVarA = new float[mesh.FaceCount];
            this.FaceBedFrictVarB = new float[mesh.FaceCount];
            float g = (float)gravity;
            float n;
            float r;
            float A;
            float Af;
            float Lf;
            float nSItoU = (float)nSItoUnits;
            float DZMin = (float)dzMin;
            for (int fIdx = 0; fIdx < mesh.FaceCount; fIdx++) {
                int fStart = FaceTableStart[fIdx];
                int fEnd = fStart + FaceTableCount[fIdx]; //1 past array end

                // Each row stores (g·n²/r^(4/3))^(-3/4), with r the hydraulic radius raised to at
                // least dzMin; the first row's r is 0 and so becomes dzMin. UpdateFaceONE raises
                // the value to -4/3: g = 9.81, n = 0.05 and r = 1 store about 16.1, which returns
                // about 0.0245. Rows with n ≤ 0 store 1e20.
                for (int i = fStart; i < fEnd; i++) { //quick Fortran conversion
                    n = nSItoU * FaceManningsTable[i];
                    if (n > 0) {
                        r = ComputeFaceHydraulicRadiusTableOne(fIdx, i);
                        r = MathF.Max(r, DZMin);
                        FaceBedFrictVarTable[i] = MathF.Pow(g * n * n / MathF.Pow(r, 4.0F / 3.0F), -0.75F);
                    } else {
                        FaceBedFrictVarTable[i] = 1e20F;
                    }
                }

                // Above the table perimeter P stays at its top value and area grows by Lf per unit
                // rise. The row value equals area / (P·(g·n²)^(3/4)), so dividing by that divisor
                // makes A + Af·wsel continue it. A face with n ≤ 0 gets intercept 1e20 and slope
                // 0.
                int iEnd = fEnd - 1;
                n = nSItoU * FaceManningsTable[iEnd];
                if (n > 0) {
                    Lf = this.Mesh.MetadataCache.FaceSimpleLengths[fIdx];
                    r = MathF.Pow(MathF.Pow(FaceWettedPerimeterTable[iEnd], 4.0F / 3.0F) * g * n * n, 3.0F / 4.0F);
                    A = (FaceAreaTable[iEnd] - Lf * FaceElevationTable[iEnd]) / r;
                    Af = Lf / r;
                    FaceBedFrictVarA[fIdx] = A;
                    FaceBedFrictVarB[fIdx] = Af;
                } else {
                    FaceBedFrictVarA[fIdx] = 1e20F;
                    FaceBedFrictVarB[fIdx] = 0F;
                }
            }
        }
        public void SetConstBedFrictCoeff(double bedFrictionCoeff) {
            // Selecting the constant clears the bed-friction-table flag, so UpdateFaceONE writes
            // ConstBedFrictionCoeff instead of reading the tables.
            this.calcConstBedFrictCoeff = true;
            this.calcFaceBedFrictCoeff = false;
            this.ConstBedFrictionCoeff = bedFrictionCoeff;
        }

        public void ComputeFaceShearFluxVarTable(Mesh mesh, double gravity, double nSItoUnits) {
            this.calcFaceShearFluxCoeff = true;
            this.FaceShearFluxVarTable = new float[FaceAreaTable.Length];
            this.FaceShearFluxVarA = new float[mesh.FaceCount];
            this.FaceShearFluxVarB = new float[mesh.FaceCount];
            float rad, n;
            float A, B;
            float gC = (float)Math.Sqrt(gravity);
            float nSItoU = (float)nSItoUnits;
            float Af, Lf;
            for (int fIdx = 0; fIdx < mesh.FaceCount; fIdx++) {
                int fStart = FaceTableStart[fIdx];
                int fEnd = fStart + FaceTableCount[fIdx]; //1 past array end

                // Each row stores (n·√g)^(6/5)·R, which UpdateFaceONE raises to 5/6 to give
                // n·√g·R^(5/6); the first row's R is 0, so its value is 0.
                for (int i = fStart; i < fEnd; i++) { //quick Fortran conversion
                    rad = ComputeFaceHydraulicRadiusTableOne(fIdx, i);
                    n = nSItoU * FaceManningsTable[i];
                    //WET PERIMETER HYDR RADIUS
                    FaceShearFluxVarTable[i] = MathF.Pow(n * gC, 6F / 5F) * rad;           //ShearStressVarTable
                }

                // Above the table A is P·(n·√g)^(-6/5), so intercept B = (top area - Lf·top
                // elevation)/A and slope Af = Lf/A make B + Af·wsel equal (n·√g)^(6/5)·area/P as
                // area grows by Lf per unit rise. FaceShearFluxVarA receives the intercept and
                // FaceShearFluxVarB the slope.
                int iEnd = fEnd - 1;
                n = nSItoU * FaceManningsTable[iEnd];
                A = FaceWettedPerimeterTable[iEnd] * MathF.Pow((n * gC), -6F / 5F);       //Wetted PerimeterVar

                //No method for finding faceLength[i][0], so this works just fine
                Lf = this.Mesh.MetadataCache.FaceSimpleLengths[fIdx];
                B = (FaceAreaTable[iEnd] - Lf * FaceElevationTable[iEnd]) / A;
                Af = Lf / A;
                FaceShearFluxVarA[fIdx] = B;
                FaceShearFluxVarB[fIdx] = Af;
            }
        }

        public void ComputeFaceConveyanceTable(Mesh mesh, double nSItoUnits) {
            this.calcFaceConveyance = true;
            this.FaceConveyanceTable = new float[FaceAreaTable.Length];
            this.FaceConveyanceA = new float[mesh.FaceCount];
            this.FaceConveyanceB = new float[mesh.FaceCount];
            float rad, man;
            float area;
            float A, B;
            float nSItoU = (float)nSItoUnits;
            float Af, Lf;
            for (int fIdx = 0; fIdx < mesh.FaceCount; fIdx++) {
                int fStart = FaceTableStart[fIdx];
                int fEnd = fStart + FaceTableCount[fIdx]; //1 past array end

                // Each row stores (area·R^(2/3)/n)^(3/5), which UpdateFaceONE raises to 5/3 to get
                // area·R^(2/3)/n; area 10, R 1 and n 0.05 store 200^0.6, about 24.0.
                for (int i = fStart; i < fEnd; i++) { //quick Fortran conversion
                    rad = ComputeFaceHydraulicRadiusTableOne(fIdx, i);
                    man = nSItoU * FaceManningsTable[i];
                    area = FaceAreaTable[i];

                    FaceConveyanceTable[i] = MathF.Pow(area * MathF.Pow(rad, 2.0F / 3.0F) / man, 3.0F / 5.0F); //ConvQPTable
                }

                // With P held at its top value and R = area/P, the row value becomes area /
                // (P^(2/3)·n)^(3/5), which is linear in area; B is that divisor, and A + Af·wsel
                // continues the table as area grows by Lf per unit rise.
                int iEnd = fEnd - 1;
                man = nSItoU * FaceManningsTable[iEnd];
                //WETPERIMHYDRRAD
                B = MathF.Pow(MathF.Pow(FaceWettedPerimeterTable[iEnd], 2.0F / 3.0F) * man, 3.0F / 5.0F); //B

                //No method for finding faceLength[i][0], so this works just fine
                Lf = this.Mesh.MetadataCache.FaceSimpleLengths[fIdx];
                area = FaceAreaTable[iEnd];
                A = (area - Lf * FaceElevationTable[iEnd]) / B;
                Af = Lf / B;
                FaceConveyanceA[fIdx] = A;
                FaceConveyanceB[fIdx] = Af;
            }
        }




        /// <summary>
        /// Hydraulic radius of one row computed on the spot; the first row of a face returns 0
        /// without dividing.
        /// </summary>
        private float ComputeFaceHydraulicRadiusTableOne(int fIdx, int tblIdx) {

            int start = FaceTableStart[fIdx];
            if (tblIdx > start) { // tblIdx > start
                return FaceAreaTable[tblIdx] / FaceWettedPerimeterTable[tblIdx];
            } else {
                return 0.0f;
            }
        }
        /// <summary>
        /// Hydraulic depth of one row as area over top width; the first row of a face returns 0.
        /// </summary>
        private float ComputeFaceHydraulicDepthTableOne(int fIdx, int tblIdx) {
            int start = FaceTableStart[fIdx];
            if (tblIdx > start) { // tblIdx > start
                return FaceAreaTable[tblIdx] / ComputeFaceWettedTopWidthTableOne(fIdx, tblIdx);
            } else {
                return 0.0f;
            }
        }
        /// <summary>
        /// Top width is the area slope to the next row, so areas 20 and 60 at 11 and 12 give 40;
        /// the last row has no next row and uses the face's simple length.
        /// </summary>
        private float ComputeFaceWettedTopWidthTableOne(int fIdx, int tblIdx) {
            int end = FaceTableStart[fIdx] + FaceTableCount[fIdx];
            if (tblIdx < end - 1) { // the last index
                float res = (FaceAreaTable[(long)tblIdx + 1] - FaceAreaTable[tblIdx]) / (FaceElevationTable[(long)tblIdx + 1] - FaceElevationTable[tblIdx]);
                return res;
            }
            return this.Mesh.MetadataCache.FaceSimpleLengths[fIdx];
        }


        /// <summary>
        /// Takes each face's top row and subtracts its area times FaceInvLengths[f]: top elevation
        /// 105, area 200 and a factor of 0.01 give 103.
        /// </summary>
        public void UpdateFaceMeanElevation() {
            FaceMeanElevation = new float[this.Mesh.FaceCount];
            for (int fIdx = 0; fIdx < Mesh.FaceCount; fIdx++) {
                int lIdx = FaceTableStart[fIdx] + FaceTableCount[fIdx] - 1;
                FaceMeanElevation[fIdx] = (float)(FaceElevationTable[lIdx] - FaceAreaTable[lIdx] * Mesh.MetadataCache.FaceInvLengths[fIdx]);
            }
        }

        /// <summary>
        /// The returned Memory windows point into the shared arrays rather than copies, so writes
        /// through them change the tables.
        /// </summary>
        public void GetCellTables(int cIdx, out Memory<float> vols, out Memory<float> elevs, out Memory<float> wettedArea) {
            int start = this.CellTableStart[cIdx];
            int len = this.CellTableCount[cIdx];
            vols = this.CellVolumeTable.AsMemory(start, len);
            elevs = this.CellElevationTable.AsMemory(start, len);
            wettedArea = this.CellWettedAreaTable.AsMemory(start, len);
        }

        public void GetFaceTables(int fIdx, out Memory<float> areas, out Memory<float> elevs, out Memory<float> wettedPerim, out Memory<float> hydrRadius) {
            int start = this.FaceTableStart[fIdx];
            int len = this.FaceTableCount[fIdx];
            areas = this.FaceAreaTable.AsMemory(start, len);
            elevs = this.FaceElevationTable.AsMemory(start, len);
            wettedPerim = this.FaceWettedPerimeterTable.AsMemory(start, len);
            hydrRadius = this.FaceHydraulicRadiusTable.AsMemory(start, len);
        }



        /// <summary>
        /// Finds the first row at or above wsel: volume is interpolated with the row below, wetArea
        /// is that row's value without interpolation, and idx is its offset. At or below the bottom
        /// row volume is 0 and idx 0. Above the top idx is -1 and volume grows by the top area: 500
        /// at 102, area 300, wsel 102.5 give 650.
        /// </summary>
        public void GetCellPropertiesAtWaterSurface(int cIdx, double wsel, out double volume, out double wetArea, out int idx) {
            int start = CellTableStart[cIdx];
            int count = CellTableCount[cIdx];
            for (int i = start; i < start + count; i++) {
                double elevLast = CellElevationTable[i];
                if (wsel <= elevLast) {
                    idx = i - start;
                    wetArea = CellWettedAreaTable[i];
                    if (i > start) {
                        volume = Interp(wsel, CellElevationTable[i - 1], CellElevationTable[i],
                            CellVolumeTable[i - 1], CellVolumeTable[i]);
                    } else {
                        volume = 0;
                    }
                    return;
                }
            }
            int lastIdx = start + count - 1;
            wetArea = CellWettedAreaTable[lastIdx];
            idx = -1;

            volume = (CellVolumeTable[lastIdx] + wetArea * (wsel - CellElevationTable[lastIdx]));
        }
        /// <summary>
        /// Same row search as GetCellPropertiesAtWaterSurface, returning only the wetted area of
        /// the first row at or above wsel, or of the top row above the table.
        /// </summary>
        public void GetCellAreaWet(int cIdx, double wsel, out double wetArea) {
            int start = CellTableStart[(int)cIdx];
            int count = CellTableCount[(int)cIdx];
            for (int i = start; i < start + count; i++) {
                double elevLast = CellElevationTable[i];
                if (wsel <= elevLast) {
                    wetArea = CellWettedAreaTable[i];

                    return;
                }
            }
            int lastIdx = start + count - 1;
            wetArea = CellWettedAreaTable[lastIdx];
        }



        /// <summary>
        /// Runs UpdateCellsONE over the listed cells in chunks of 128 indexes; each chunk keeps its
        /// own negative-volume flag and sets the shared one at its end. Returns false when any new
        /// volume is negative, yet those cells still get their volume and a result written.
        /// </summary>
        public bool UpdateCells(double[] cellElevation, double[] cellArea, double[] cellVolume, double[] cellHydraulicDepth, int[] priorIndexes, double[] newCellVolumes, List<int> cellIndexes, ThreadFor threadFor) {
            EnsurePartialTables();
            if (threadFor == null) threadFor = ThreadFor.DefaultSingleThread;
            bool anyNegative = false;
            threadFor.Run(cellIndexes.Count, (int start, int stop) => {
                var cellIndexesLocal = cellIndexes;
                var newCellVolumeLocal = newCellVolumes;
                var errorCellVolumeNegativeLocal = false;
                // The range from threadFor is used as inclusive at both ends.
                for (int i = start; i <= stop; i++) {
                    int cIdx = cellIndexesLocal[i];
                    UpdateCellsONE(in cIdx, cellElevation, cellArea, cellVolume, cellHydraulicDepth, priorIndexes, in newCellVolumeLocal, ref errorCellVolumeNegativeLocal);
                }
                if (errorCellVolumeNegativeLocal) anyNegative = true;


            }, chunkSize: 128);

            return (!anyNegative);
        }

        //Single threaded method to update cells for either all or a set subset.
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public void UpdateCellsONE(in int cIdx, double[] cellElevation, double[] cellArea, double[] cellVolume, double[] cellHydraulicDepth, int[] cellPriorIndexes, in double[] newCellVolume, ref bool errorCellVolumeNegative) {
            int j;
            double newVol;
            // cellPriorIndexes[c] holds the row offset, relative to the block start, found on the
            // previous call, so a volume still inside the same segment is resolved without any
            // search.
            newVol = newCellVolume[cIdx];
            cellVolume[cIdx] = newVol;
            if (newVol < 0) {
                lock (this) {
                    errorCellVolumeNegative = true;
                }
            }
            int cTblStart = CellTableStart[cIdx];
            j = cTblStart + cellPriorIndexes[cIdx]; //to make it an index into the CellVolumeTable

            //check first if the new value fits in the same index when compared to the previous index
            //also note the first and last tables in a cut will only have one prior index.

            if (j > cTblStart) {  //This is never the last value in the cell table.
                // surfaceArea and surfaceAreaPrev hold the volumes of rows j and j - 1. When the
                // new volume lies between them, elevation and area come from one ratio and depth
                // is volume over that area: volumes 100 and 300 at 10 and 11 with new volume 200
                // give ratio 0.5 and elevation 10.5.
                double surfaceArea = this.CellVolumeTable[j];
                double surfaceAreaPrev = this.CellVolumeTable[j - 1];
                if (newVol <= surfaceArea && newVol >= surfaceAreaPrev) {
                    double ratio = InterpRatio(newVol, surfaceAreaPrev, surfaceArea);
                    cellElevation[cIdx] = InterpLinear(ratio, CellElevationTable[j - 1], CellElevationTable[j]);
                    if (cellArea != null || cellHydraulicDepth != null) {
                        double surface = InterpLinear(ratio, CellWettedAreaTable[j - 1], CellWettedAreaTable[j]);
                        if (cellArea != null) {
                            cellArea[cIdx] = surface;
                        }
                        if (cellHydraulicDepth != null) {
                            cellHydraulicDepth[cIdx] = newVol / surface;
                        }
                    }
                    return;
                }
            }

            //not the same index, what about the same table, or is this the first one?
            if (newVol <= 0) { //lowest stage
                //NOTE: This returns Area = 0, elevation at the bottom of the table, and cell hydraulic depth = 0.
                if (cellArea != null) {
                    cellArea[cIdx] = this.CellWettedAreaTable[cTblStart];
                }
                if (cellHydraulicDepth != null) {
                    cellHydraulicDepth[cIdx] = 0;
                }
                cellPriorIndexes[cIdx] = 0;
                cellElevation[cIdx] = this.CellElevationTable[cTblStart];
                return;
            }
            // Above the top volume, elevation rises by the excess over the top wetted area: top
            // volume 1000 at 105 with area 200 and new volume 1400 gives 107, and the prior offset
            // moves to the last row.
            int cTblEnd = cTblStart + CellTableCount[cIdx] - 1;
            double lastSurface = CellVolumeTable[cTblEnd];
            if (newVol > lastSurface) {                                   //last tbl value (This increments cell elevation in displayed volumes)
                double sa = CellWettedAreaTable[cTblEnd];
                if (cellArea != null) {
                    cellArea[cIdx] = sa;
                }
                if (cellHydraulicDepth != null) {
                    cellHydraulicDepth[cIdx] = newVol / sa;
                }
                cellPriorIndexes[cIdx] = CellTableCount[cIdx] - 1;
                cellElevation[cIdx] = CellElevationTable[cTblEnd] + (newVol - lastSurface) / sa;
                return;
            }
            //speed these up by checking whether at the top of the table
            double curSurface = CellVolumeTable[j];
            if (newVol > curSurface) {
                int i = j;
                while (i <= cTblEnd) { //search down, the volume should be greater than the area
                    curSurface = CellVolumeTable[i];
                    if (newVol <= curSurface) {
                        cellPriorIndexes[cIdx] = i - cTblStart;
                        double ratio = InterpRatio(newVol, CellVolumeTable[i - 1], curSurface);
                        cellElevation[cIdx] = InterpLinear(ratio, CellElevationTable[i - 1], CellElevationTable[i]);
                        if (cellArea != null || cellHydraulicDepth != null) {
                            double surface = InterpLinear(ratio, CellWettedAreaTable[i - 1], CellWettedAreaTable[i]);
                            if (cellArea != null) {
                                cellArea[cIdx] = surface;
                            }
                            if (cellHydraulicDepth != null) {
                                cellHydraulicDepth[cIdx] = newVol / surface;
                            }
                        }
                        break;
                    }
                    i++;
                }
            } else {
                int i = j - 1;
                while (i > cTblStart) { //starting point is smaller than the new area, search down
                    curSurface = CellVolumeTable[i - 1];
                    if (newVol > curSurface) {
                        cellPriorIndexes[cIdx] = i - cTblStart;
                        double ratio = InterpRatio(newVol, curSurface, CellVolumeTable[i]);
                        cellElevation[cIdx] = InterpLinear(ratio, CellElevationTable[i - 1], CellElevationTable[i]);
                        if (cellArea != null || cellHydraulicDepth != null) {
                            double surface = InterpLinear(ratio, CellWettedAreaTable[i - 1], CellWettedAreaTable[i]);
                            if (cellArea != null) {
                                cellArea[cIdx] = surface;
                            }
                            if (cellHydraulicDepth != null) {
                                cellHydraulicDepth[cIdx] = newVol / surface;
                            }
                        }
                        break;
                    }
                    i--;
                }
            }
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public void UpdateCellPartial(in int cIdx, ref double cellElevation, ref double cellArea, in double newCellVolume) {
            // Passes the cell's stored window by reference, so moving the window updates
            // _partialCellProps in place.
            UpdateCellPartial(cIdx, ref _partialCellProps[cIdx], ref cellElevation, ref cellArea, newCellVolume);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        private void UpdateCellPartial(int cIdx, ref PartialCellProps cellProps, ref double cellElevation, ref double cellArea, double newCellVolume) {
            // A zero volume returns the window's first elevation and area 0, first moving the
            // window to the bottom of the table unless Vol1 is already 0.
            if (newCellVolume == 0) {
                if (!cellProps.IsBottomOfTable)
                    UpdateCellWindow(cIdx, ref cellProps, 0);

                cellElevation = cellProps.Elev1;
                cellArea = 0;
                return;
            }


            // The window moves only when the volume leaves it, falling below Vol1 or rising above
            // Vol3 while rows remain above; at the top window a larger volume leaves it in place
            // and is extended with FinalArea below.
            if (newCellVolume < cellProps.Vol1 || (newCellVolume > cellProps.VolTOP && !cellProps.IsTopOfTable)) {
                UpdateCellWindow(cIdx, ref cellProps, newCellVolume);

                if (newCellVolume > cellProps.VolTOP) {
                    if (!cellProps.IsTopOfTable)
                        Debug.WriteLine($"From MeshPropertyTables.UpdateCell: Trying to read cell higher than the table's max. cIdx: {cIdx}, volume: {newCellVolume}, elev: {cellElevation}");
                }
            }


            // Inside the window elevation is interpolated on the first or second segment, and area
            // is that segment's slope Area12 or Area23; above Vol3 elevation rises by the excess
            // over FinalArea. Window volumes 0, 50, 150 at 100, 101, 102 with volume 100 give
            // 101.5 and area 100.
            if (newCellVolume < cellProps.Vol2) {
                //Otherwise, proceed with interpolation as usual.
                cellElevation = Interp(newCellVolume, cellProps.Vol1, cellProps.Vol2,
                    cellProps.Elev1, cellProps.Elev2);
                cellArea = cellProps.Area12;
            } else if (newCellVolume <= cellProps.Vol3) {
                cellElevation = Interp(newCellVolume, cellProps.Vol2, cellProps.Vol3,
                   cellProps.Elev2, cellProps.Elev3);
                cellArea = cellProps.Area23;
            } else {
                cellArea = cellProps.FinalArea;
                cellElevation = cellProps.Elev3 + (newCellVolume - cellProps.Vol3) / cellArea;
            }

        }

        private void UpdateCellWindow(int cIdx, ref PartialCellProps cellProps, double volume) {
            int start = CellTableStart[cIdx];
            int count = CellTableCount[cIdx];
            int end = start + count - 1;
            if (count == 3) {
                //Special case - if it's a 3 cell property table, then there's only one window.
                cellProps.IsTopOfTable = true;
                cellProps.Index = 0;
                cellProps.Elev1 = CellElevationTable[start];
                cellProps.Vol1 = CellVolumeTable[start];
                cellProps.Elev2 = CellElevationTable[start + 1];
                cellProps.Vol2 = CellVolumeTable[start + 1];
                cellProps.Elev3 = CellElevationTable[start + 2];
                cellProps.Vol3 = CellVolumeTable[start + 2];
            }
            if (count <= 3) {
                throw new NotImplementedException();
            }

            // cIndex is the flat index of the window's first row; Index holds its offset from the
            // block start.
            int cIndex = start + cellProps.Index;

            // Searching up from the row just above the window, the first row whose volume exceeds
            // the target becomes the window's middle row, and IsTopOfTable is set when the third
            // row is the block's last. Reaching the last row, or finding no such row, puts the
            // window on the top three rows.
            if (volume > cellProps.Vol3) { //Upper Search, index up.
                //The last check is checking that , the search hasn't exceeded the table
                if (cellProps.IsTopOfTable)
                    return;

                for (int i = cIndex + 3; i <= end; i++) {
                    double vol = CellVolumeTable[i];
                    if (vol > volume) {
                        //We want t have this be the window before this value (i-1)

                        if (i == end)
                            break; //We don't want the window to move up anymore. - this should already be recorded.

                        cellProps.IsTopOfTable = (i + 1 == end);
                        cellProps.Index = (ushort)(i - 1 - start);
                        cellProps.Elev1 = CellElevationTable[i - 1];
                        cellProps.Vol1 = CellVolumeTable[i - 1];
                        cellProps.Elev2 = CellElevationTable[i];
                        cellProps.Vol2 = CellVolumeTable[i];
                        cellProps.Elev3 = CellElevationTable[i + 1];
                        cellProps.Vol3 = CellVolumeTable[i + 1];

                        return;
                    }
                }

                //We exceeded the table.
                cellProps.IsTopOfTable = true;
                cellProps.Index = (ushort)(end - 2 - start);
                cellProps.Elev1 = CellElevationTable[end - 2];
                cellProps.Vol1 = CellVolumeTable[end - 2];
                cellProps.Elev2 = CellElevationTable[end - 1];
                cellProps.Vol2 = CellVolumeTable[end - 1];
                cellProps.Elev3 = CellElevationTable[end];
                cellProps.Vol3 = CellVolumeTable[end];
            } else if (volume < cellProps.Vol1) {
                //Search down.
                cellProps.IsTopOfTable = false;

                // Searching down from the row just below the window, the first row with volume
                // under the target becomes the middle row; finding it at start + 1, or finding
                // none, puts the window on the block's first three rows.
                for (int i = cIndex - 1; i > start; i--) {
                    double vol = CellVolumeTable[i];
                    if (vol < volume) {
                        if (i < (start + 3 - 1))
                            //We want t have this be the window before this value (i)
                            break; //We already have the window at the top, which covers the value, so we're done.

                        cellProps.Index = (ushort)(i - 1 - start);
                        cellProps.Elev1 = CellElevationTable[i - 1];
                        cellProps.Vol1 = CellVolumeTable[i - 1];
                        cellProps.Elev2 = CellElevationTable[i];
                        cellProps.Vol2 = CellVolumeTable[i];
                        cellProps.Elev3 = CellElevationTable[i + 1];
                        cellProps.Vol3 = CellVolumeTable[i + 1];

                        return;
                    }
                }
                //We're done, we reached the bottom of the table.
                cellProps.Index = 0;
                cellProps.Elev1 = CellElevationTable[start];
                cellProps.Vol1 = CellVolumeTable[start];
                cellProps.Elev2 = CellElevationTable[start + 1];
                cellProps.Vol2 = CellVolumeTable[start + 1];
                cellProps.Elev3 = CellElevationTable[start + 2];
                cellProps.Vol3 = CellVolumeTable[start + 2];
            } else {
                // Callers move the window only when the volume lies outside Vol1 to Vol3; a volume
                // inside that range reaches this exception.
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// No-op if already complete
        /// </summary>
        public void EnsurePartialTables() {
        }

        private PartialCellProps SeedPartialProp(int cIdx) {
            int start = CellTableStart[cIdx];
            int count = CellTableCount[cIdx];

            PartialCellProps props = new PartialCellProps();

            // FinalArea is the top row's wetted area, the area used to extend elevation above the
            // table.
            props.FinalArea = CellWettedAreaTable[start + count - 1];

            //In the defined case
            if (count >= 3) {
                // With three or more rows the window starts on the first three and is marked top
                // only when there are exactly three.
                props.IsTopOfTable = (count == 3);
                props.Index = 0;
                props.Vol1 = CellVolumeTable[start];
                props.Vol2 = CellVolumeTable[start + 1];
                props.Vol3 = CellVolumeTable[start + 2];
                props.Elev1 = CellElevationTable[start];
                props.Elev2 = CellElevationTable[start + 1];
                props.Elev3 = CellElevationTable[start + 2];
            } else { //count < 3
                props.IsTopOfTable = true;
                props.Index = 0;
                props.Elev1 = CellElevationTable[start];
                props.Vol1 = CellVolumeTable[start];

                // Shorter blocks get synthetic rows one elevation unit apart. With two rows the
                // third volume adds the second row's wetted area, so Area23 equals it: rows (0,
                // 100) and (40, 101) with area 60 give a third row (100, 102).
                if (count == 1) {
                    props.Elev2 = props.Elev1 + 1;
                    props.Vol2 = props.Vol1 + props.FinalArea;
                    props.Elev3 = props.Elev2 + 1;
                    props.Vol3 = props.Vol2 + 2 * props.FinalArea;
                } else if (count == 2) {
                    props.Elev2 = CellElevationTable[start + 1];
                    props.Vol2 = CellVolumeTable[start + 1];
                    props.Elev3 = props.Elev2 + 1;
                    props.Vol3 = props.Vol2 + CellWettedAreaTable[start + 1];
                } else {
                    throw new NotImplementedException();
                }


            }


            return props;
        }

        /// <summary>
        /// A three-row window copied out of one cell block, with the window offset and a top flag
        /// packed into one ushort, so a cell update reads no table rows while its volume stays
        /// inside the window.
        /// </summary>
        private struct PartialCellProps {
            public const int PointsPerPartial = 3;
            public const int SegmentsPerPartial = 2;

            /// <summary>
            /// A copy of _CellVolumeTable, 3 indices at a time. Used sort of like a "sliding window".
            /// </summary>
            public float Vol1, Elev1, Vol2, Elev2, Vol3, Elev3;
            /// <summary>
            /// Copy of the 3rd CellWettedAreaTable, if the end of the CellProp table is less than 3,
            /// Then this area equals the Area12 computation.
            /// </summary>
            public float FinalArea;
            /// <summary>
            /// Least significant 15 bits of this ushort are the index, 16th bit is whether the LAST element in the CellTable is rec
            /// </summary>
            private ushort _data;
            /// <summary>
            /// TOP is the high bit of _data and NTOP masks the low 15 bits, so Index has to stay
            /// below 32768 or the setter's OR would reach the TOP bit.
            /// </summary>
            private const ushort TOP = 0b1000_0000_0000_0000;
            private const ushort NTOP = 0b0111_1111_1111_1111;


            //NON-STORED computations:
            public float VolTOP {
                get {
                    return this.Vol3;
                }
            }


            /// <summary>
            /// Slopes of the window's two segments, change in volume over change in elevation,
            /// which serve as plan areas in UpdateCellPartial: volumes 0 and 50 at 100 and 101 give
            /// Area12 of 50.
            /// </summary>
            public float Area12 {
                get {
                    return (Vol2 - Vol1) / (Elev2 - Elev1);
                }
            }

            public float Area23 {
                get {
                    return (Vol3 - Vol2) / (Elev3 - Elev2);
                }
            }

            public bool IsTopOfTable {
                get {
                    return (_data & TOP) != 0;
                }
                set {
                    if (value) _data |= TOP;
                    else _data &= NTOP;
                }
            }

            public bool IsBottomOfTable {
                //Gets whether Vol1/Elev1 represent the bottom of the table
                get {
                    // Rests on the first row of a block having volume 0, as ComputeSimple and
                    // Reduce build it.
                    return (this.Vol1 == 0);
                }
            }

            public ushort Index {
                get {
                    return (ushort)(_data & NTOP);
                }
                set {
                    // Keeps only the TOP bit of the old value and ORs in the new offset: with the
                    // flag set, Index 5 leaves _data at 0x8005.
                    _data = (ushort)((_data & TOP) | value);
                }
            }
        }

        #endregion

        #region Single Item Calculations

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public void UpdateFaceONE(in int fIdx, int[] prevFoundIndexes, double[] faceWsel, double[] faceArea, double[] faceHydrRadius, double[] faceHydrDepth, double[] faceManning, double[] faceNonlinFrictCoeff, double[] faceShearFluxCoeff, double[] faceConveyance, in double wsel) {
            Face f = Mesh.Faces[fIdx];

            //faceIdx is made up of the mesh's faceIndex
            // which in turns refers to a whole cluster of cell tables
            // e.g. face f has cell index table start at 15 with 7 tables, so indexes are [15,16,17,18,19,20,21]
            //tables of area, elevation, manning, wetted perimeter and  hydraulic depth to that single face.
            int previdx = prevFoundIndexes[fIdx];
            // An offset of 0 means the face has not been looked up, so the search starts at row 1;
            // otherwise an unchanged wsel returns at once and leaves the outputs from the previous
            // call.
            if (previdx != 0) {
                if (faceWsel[fIdx] == wsel)
                    return;
            } else previdx = 1;

            int fStart = FaceTableStart[fIdx];
            int fEnd = fStart + FaceTableCount[fIdx];   //end is 1 past the last index
            int i = fStart + previdx;

            // The two loops move i until row i - 1 is below wsel and row i is at or above it,
            // first up from the prior row and then down; i equal to fEnd means wsel is above every
            // row. Rows at 10, 11, 12 with wsel 11.4 stop at the row at 12.
            while (i < fEnd && wsel > FaceElevationTable[i])
                ++i;

            while ((i - 1) > fStart && wsel < FaceElevationTable[i - 1])
                --i;

            //find which index in the FaceTable the wsel is at (i)

            if ((i - 1) == fStart && wsel <= FaceElevationTable[i - 1]) { //special index, the lowest, wsel is below the lowest value in the table
                // At or below the bottom row, the outputs take the bottom row's values. faceWsel
                // holds the bottom elevation, not wsel, and prevFoundIndexes points at row 1, so the
                // depth and conveyance helpers give 0.
                prevFoundIndexes[fIdx] = 1;
                --i; //decrement i by one, so it represents an index into FaceElevationTable and FaceAreaTable, etc...
                faceWsel[fIdx] = FaceElevationTable[i];
                faceArea[fIdx] = FaceAreaTable[i];
                if (calcFaceManning)
                    faceManning[fIdx] = FaceManningsTable[i];
                if (calcFaceHydrRadius)
                    faceHydrRadius[fIdx] = this.FaceHydraulicRadiusTable[i];
                if (calcFaceHydrDepth)
                    faceHydrDepth[fIdx] = this.FaceHydraulicDepthTable[i];
                if (calcFaceBedFrictCoeff)
                    faceNonlinFrictCoeff[fIdx] = Math.Pow(this.FaceBedFrictVarTable[i], -4.0 / 3.0);
                else if (calcConstBedFrictCoeff)
                    faceNonlinFrictCoeff[fIdx] = ConstBedFrictionCoeff;
                if (calcFaceShearFluxCoeff)
                    faceShearFluxCoeff[fIdx] = Math.Pow(this.FaceShearFluxVarTable[i], 5.0 / 6.0);
                if (calcFaceConveyance)
                    faceConveyance[fIdx] = Math.Pow(this.FaceConveyanceTable[i], 5.0 / 3.0);
                return;
            }

            //else wsel > FaceElevationTable[i-1]
            //save the table index
            faceWsel[fIdx] = wsel;
            // The stored offset is i - fStart, which equals the row count when wsel is above the
            // table; ComputeFaceHydraulicDepth and ComputeFaceConveyanceByArea read that as their
            // extrapolation case.
            prevFoundIndexes[fIdx] = i - fStart;

            double fAreaInterpRatio;
            // Above the table area grows by face length per unit rise from the top row, radius
            // uses the top perimeter, depth uses the face length, and the transformed coefficients
            // use their per-face intercept and slope. Top area 200 at 105, length 100 and wsel
            // 105.5 give area 250 and depth 2.5.
            if (i == fEnd) {
                --i;
                //there was not an index high enough, so extrapolate the last slope/length to get there
                double faceElev = FaceElevationTable[i];
                double faceLength = this.Mesh.MetadataCache.FaceSimpleLengths[fIdx];
                double res = FaceAreaTable[i] + faceLength * (wsel - faceElev);

                faceArea[fIdx] = res;
                if (calcFaceManning)
                    faceManning[fIdx] = FaceManningsTable[i];
                if (calcFaceHydrRadius)
                    faceHydrRadius[fIdx] = res / FaceWettedPerimeterTable[i];
                if (calcFaceHydrDepth)
                    faceHydrDepth[fIdx] = res / faceLength;
                if (calcFaceBedFrictCoeff)
                    faceNonlinFrictCoeff[fIdx] = Math.Pow(this.FaceBedFrictVarA[fIdx] + this.FaceBedFrictVarB[fIdx] * wsel, -4.0 / 3.0);
                else if (calcConstBedFrictCoeff)
                    faceNonlinFrictCoeff[fIdx] = ConstBedFrictionCoeff;
                if (calcFaceShearFluxCoeff)
                    faceShearFluxCoeff[fIdx] = Math.Pow(this.FaceShearFluxVarA[fIdx] + this.FaceShearFluxVarB[fIdx] * wsel, 5.0 / 6.0);
                if (calcFaceConveyance)
                    faceConveyance[fIdx] = Math.Pow(this.FaceConveyanceA[fIdx] + this.FaceConveyanceB[fIdx] * wsel, 5.0 / 3.0);
            } else {
                // One elevation ratio interpolates every output, and transformed tables are
                // interpolated before being raised back; rows at 11 and 12 with wsel 11.4 give
                // ratio 0.4, and areas 20 and 60 give 36.
                fAreaInterpRatio = InterpRatio(wsel, FaceElevationTable[(long)i - 1], FaceElevationTable[i]);
                faceArea[fIdx] = InterpLinear(fAreaInterpRatio, FaceAreaTable[(long)i - 1], FaceAreaTable[i]);
                if (calcFaceManning)
                    faceManning[fIdx] = InterpLinear(fAreaInterpRatio, FaceManningsTable[(long)i - 1], FaceManningsTable[i]);
                if (calcFaceHydrRadius)
                    faceHydrRadius[fIdx] = InterpLinear(fAreaInterpRatio, this.FaceHydraulicRadiusTable[(long)i - 1], FaceHydraulicRadiusTable[i]);
                if (calcFaceHydrDepth)
                    faceHydrDepth[fIdx] = InterpLinear(fAreaInterpRatio, FaceHydraulicDepthTable[(long)i - 1], FaceHydraulicDepthTable[i]);
                if (calcFaceBedFrictCoeff)
                    faceNonlinFrictCoeff[fIdx] = Math.Pow(InterpLinear(fAreaInterpRatio, FaceBedFrictVarTable[(long)i - 1], FaceBedFrictVarTable[i]), -4.0 / 3.0);
                else if (calcConstBedFrictCoeff)
                    faceNonlinFrictCoeff[fIdx] = ConstBedFrictionCoeff;
                if (calcFaceShearFluxCoeff)
                    faceShearFluxCoeff[fIdx] = Math.Pow(InterpLinear(fAreaInterpRatio, FaceShearFluxVarTable[(long)i - 1], FaceShearFluxVarTable[i]), 5.0 / 6.0);
                if (calcFaceConveyance)
                    faceConveyance[fIdx] = Math.Pow(InterpLinear(fAreaInterpRatio, FaceConveyanceTable[(long)i - 1], FaceConveyanceTable[i]), 5.0 / 3.0);
            }
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public double ComputeFaceHydraulicDepth(in int fIdx, int[] prevFoundIndexes, in double wsel) {
            //Equivalent to single value UpdateFaceONE but only for depth. 
            //This could be more speedy
            int previdx = prevFoundIndexes[(long)fIdx];
            // No rows are searched here; the offset stored by an earlier UpdateFaceONE for the
            // same wsel selects the row, and 0 there means no lookup yet, giving depth 0.
            if (previdx == 0) {
                return 0; //The less specific calls of UpdateFaceOne set Depth to zero if the WSEL is lower than the lowest elevation on the Face interpolation table.
            }

            int fStart = FaceTableStart[fIdx];
            int i = fStart + previdx;
            if (i - 1 == fStart && wsel <= FaceElevationTable[i - 1]) {
                return 0;
            }

            int fEnd = fStart + FaceTableCount[fIdx];
            // Above the table depth is the top area over face length plus the rise above the top
            // row: area 200, length 100 and a rise of 0.5 give 2.5.
            if (i == fEnd) {
                --i;
                //extrapolate the depth.
                double faceElev = FaceElevationTable[i];
                double faceLength = this.Mesh.MetadataCache.FaceSimpleLengths[fIdx];
                float res = (float)(FaceAreaTable[i] / faceLength + wsel - faceElev);
                return res;
            }

            //We're in the middle of the table, so use a simple interpolation scheme
            double fAreaInterpRatio = InterpRatio(wsel, FaceElevationTable[i - 1], FaceElevationTable[i]);
            float d1 = this.ComputeFaceHydraulicDepthTableOne(fIdx, i - 1);
            float d0 = this.ComputeFaceHydraulicDepthTableOne(fIdx, i);
            return InterpLinear(fAreaInterpRatio, d1, d0);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public double ComputeFaceConveyanceByArea(in int fIdx, int[] prevFoundIndexes, in double wsel, double nSItoUnits) {
            //Equivalent to single value UpdateFaceONE but only for conveyance. 
            //This could be more speedy
            int previdx = prevFoundIndexes[fIdx];
            // Like ComputeFaceHydraulicDepth this relies on the offset stored by UpdateFaceONE and
            // returns 0 before the first lookup or at or below the bottom row; the result is
            // R^(2/3) / (nSItoUnits · n), with R the hydraulic radius.
            if (previdx == 0) {
                return 0; //The less specific calls of UpdateFaceOne set Depth to zero if the WSEL is lower than the lowest elevation on the Face interpolation table.
            }

            int fStart = FaceTableStart[fIdx];
            int i = fStart + previdx;
            if (i - 1 == fStart && wsel <= FaceElevationTable[i - 1]) {
                return 0;
            }

            int fEnd = fStart + FaceTableCount[fIdx];
            // Above the table R is the extended area over the top perimeter, so an area of 250
            // over a perimeter of 50 gives R = 5.
            if (i == fEnd) {
                --i;

                double faceElev = FaceElevationTable[i];
                double faceLength = Mesh.MetadataCache.FaceSimpleLengths[fIdx];
                double faceA = FaceAreaTable[i] + faceLength * (wsel - faceElev);
                double faceMan = FaceManningsTable[i];
                double faceR = faceA / FaceWettedPerimeterTable[i];
                double res = Math.Pow(faceR, 2.0 / 3.0) / (nSItoUnits * faceMan);
                return res;
            }

            //We're in the middle of the table, so use a simple interpolation scheme
            double fAreaInterpRatio = InterpRatio(wsel, FaceElevationTable[i - 1], FaceElevationTable[i]);

            // n and R are interpolated separately before the power is taken; R comes from
            // FaceHydraulicRadiusTable, so ComputeFaceHydraulicRadiusTables has to have filled it.
            double fintManning = InterpLinear(fAreaInterpRatio, FaceManningsTable[i - 1], FaceManningsTable[i]);
            double fintR = InterpLinear(fAreaInterpRatio, FaceHydraulicRadiusTable[i - 1], FaceHydraulicRadiusTable[i]);
            double fHydrCond = Math.Pow(fintR, 2.0 / 3.0) / (nSItoUnits * fintManning);
            return fHydrCond;
        }


        public double InterpolateCellElevation(int cIdx, double volume) {
            GetCellTables(cIdx, out Memory<float> volArr, out Memory<float> elevArr, out Memory<float> wetted);

            var vols = volArr.Span;
            var elevs = elevArr.Span;
            var wets = wetted.Span;
            // Volumes at or above the last row extend with the top wetted area, volume 0 returns
            // the bottom elevation, and otherwise the segment with vol[i-1] ≤ volume < vol[i] is
            // interpolated: volumes 0, 10, 40 at 100, 101, 102 and volume 25 give 101.5. A
            // negative volume matches no segment and throws.
            var lastVol = vols[^1];
            if (volume >= lastVol) {
                var lastElev = elevs[^1];
                var lastWet = wets[^1];
                return lastElev + (volume - lastVol) / lastWet;
            }
            if (volume == 0) {
                return elevs[0];
            }


            for (int i = 1; i < vols.Length; i++) {
                double volNow = vols[i];
                double vol = vols[i - 1];
                if (volume >= vol && volume < volNow) {
                    return Interp(volume, vol, volNow, elevs[i - 1], elevs[i]);
                }
            }

            throw new Exception("Error");
        }
        /// <summary>
        /// Inverse of InterpolateCellElevation: at or below the bottom it returns 0, at or above
        /// the top it adds the rise times the top wetted area, and between rows it interpolates on
        /// the bracketing elevations, so 101.5 on the same rows gives 25.
        /// </summary>
        public double InterpolateCellVolume(int cIdx, double elev) {
            GetCellTables(cIdx, out Memory<float> volArr, out Memory<float> elevArr, out Memory<float> wetted);

            var vols = volArr.Span;
            var elevs = elevArr.Span;
            var wets = wetted.Span;
            var lastElev = elevs[^1];
            if (elev <= elevs[0]) {
                return 0;
            }
            if (elev >= lastElev) {
                var lastVol = vols[^1];
                var lastWet = wets[^1];

                return lastVol + (elev - lastElev) * lastWet;
            }


            for (int i = 1; i < vols.Length; i++) {
                double elevNow = elevs[i];
                double elevPrev = elevs[i - 1];
                if (elev >= elevPrev && elev < elevNow) {
                    return Interp(elev, elevPrev, elevNow, vols[i - 1], vols[i]);
                }
            }

            throw new Exception("Error");
        }

        public double InterpolateFaceArea(int fIdx, double elev) {
            GetFaceTables(fIdx, out Memory<float> areas, out Memory<float> elevArr, out Memory<float> wetPerim, out Memory<float> hydrRad);

            var vols = areas.Span;
            var elevs = elevArr.Span;
            var lastElev = elevs[^1];
            // vols here holds face areas; at or below the bottom row the area is 0, and between
            // rows it is interpolated on the bracketing elevations.
            if (elev <= elevs[0]) {
                return 0;
            }
            if (elev >= lastElev) {
                // Above the table the whole face is wet, so the area grows by the face length per
                // unit rise, as in UpdateFaceONE.
                var lastVol = vols[^1];
                return lastVol + (elev - lastElev) * Mesh.MetadataCache.FaceSimpleLengths[fIdx];
            }


            for (int i = 1; i < elevs.Length; i++) {
                double elevNow = elevs[i];
                double elevPrev = elevs[i - 1];
                if (elev >= elevPrev && elev < elevNow) {
                    return Interp(elev, elevPrev, elevNow, vols[i - 1], vols[i]);
                }
            }

            throw new Exception("Error");
        }

        /// <summary>
        /// r is the fraction from a2 back toward a1, negated, so the result is b2 - (a2 - a)/(a2 -
        /// a1)·(b2 - b1), plain linear interpolation: a = 1.5 between 1 and 2 with b of 10 and 20
        /// gives r = -0.5 and 15.
        /// </summary>
        private double Interp(double a, double a1, double a2, double b1, double b2) {
            //calcaulte the interpolation ratio
            double r = (a2 - a) / (a1 - a2);
            return r * (b2 - b1) + b2;
        }

        /// <summary>
        /// Same form as Interp, with one elevation ratio applied to area, hydraulic radius and
        /// Manning's n.
        /// </summary>
        private void InterpFaceH(double elev, double a1, double a2, double e1, double e2, double rad1, double rad2, double man1, double man2, out double area, out double rad, out double man) {
            double interp = ((e2 - elev) / (e1 - e2));

            area = interp * (a2 - a1) + a2;
            rad = interp * (rad2 - rad1) + rad2;
            man = interp * (man2 - man1) + man2;
        }

        /// <summary>
        /// InterpRatio gives the fraction of the way from e1 to e2 and InterpLinear applies it:
        /// 11.4 between 11 and 12 gives 0.4, and 0.4 between 20 and 60 gives 36.
        /// </summary>
        private static double InterpRatio(double elev, double e1, double e2) {
            return (elev - e1) / (e2 - e1);
        }

        private static double InterpLinear(double ratio, double b1, double b2) {
            return ratio * (b2 - b1) + b1;
        }
        #endregion

        #region Floodfill related
        /// <summary>
        /// Searches the floodfill area above the seedCell index and around. Calls visitCell
        /// for every cell where stage is above the minimum elevation
        /// </summary>
        public void Floodfill(int seedCell, double stage, Action<int> visitCell, bool includeSeedCell = false) {
            // A face passes when its stored minimum elevation is below stage, so
            // FaceMinimumElevations has to be filled, by RebuildMinElevationsFromFullTables or
            // Stream, before this is called.
            Mesh.Floodfill(seedCell,
                fIdx => FaceMinimumElevations[fIdx] < stage,
                cIdx => visitCell(cIdx), includeSeedCell);
        }
        #endregion

        #region printing methods
        //Print out the statuses of the arrays.
        public string CellPropertySummary(int cIdx) {
            // Writes one line per row with block offset, flat index, elevation, volume and wetted
            // area, so the wetted-area table has to be built first.
            StringBuilder sb = new StringBuilder();
            sb.AppendLine($"cell {cIdx}");
            sb.AppendLine($"count: {CellTableCount[cIdx]}  start: {CellTableStart[cIdx]}");
            sb.AppendLine($"   i table    elev        vol       area");
            for (int i = 0; i < CellTableCount[cIdx]; i++) {
                int tblIdx = i + CellTableStart[cIdx];
                sb.AppendLine(string.Format("{0,4}  {1,4} {2,7:G5} {3,8:E3} {4,8:E3}",
                    i, tblIdx, CellElevationTable[tblIdx], CellVolumeTable[tblIdx], CellWettedAreaTable[tblIdx]
                ));
            }
            return sb.ToString();
        }

        public string FacePropertySummary(int fIdx) {
            // Writes one line per row with block offset, flat index, elevation, area, wetted
            // perimeter and hydraulic radius.
            StringBuilder sb = new StringBuilder();
            sb.AppendLine($"face {fIdx}");
            sb.AppendLine($"count: {FaceTableCount[fIdx]}  start: {FaceTableStart[fIdx]}");
            sb.AppendLine($"   i   table      elev       area      length    R");
            for (int i = 0; i < FaceTableCount[fIdx]; i++) {
                int tblIdx = i + FaceTableStart[fIdx];
                sb.AppendLine(string.Format("{0,4}  {1,6} {2,7:G8} {3,8:E3} {4,8:E3} {5,8:E3}",
                    i, tblIdx, FaceElevationTable[tblIdx], FaceAreaTable[tblIdx], FaceWettedPerimeterTable[tblIdx], FaceHydraulicRadiusTable[tblIdx]
                ));
            }
            return sb.ToString();
        }


        public void Stats(out int smallestCellCount, out int largestCellCount, out double avgCellCount,
            out int smallestFaceCount, out int largestFaceCount, out double avgFaceCount) {
            // Min, Max and Average over the count arrays throw on a mesh with no cells or no
            // faces, as LINQ does for empty sequences.
            smallestCellCount = CellTableCount.Min();
            largestCellCount = CellTableCount.Max();
            avgCellCount = CellTableCount.Select(s => (double)s).Average();
            smallestFaceCount = FaceTableCount.Min();
            largestFaceCount = FaceTableCount.Max();
            avgFaceCount = FaceTableCount.Select(s => (double)s).Average();
        }

        public string GetStatsStatusString() {
            Stats(out var smlCell, out var lrgCell, out var avgCell, out var smlFace, out var lrgFace, out var avgFace);
            var line = System.Environment.NewLine;
            return $"Smallest Cell {smlCell}{line}LargestCell {lrgCell}{line}AverageCell {avgCell}{line}SmallestFace {smlFace}{line}LargestFace {lrgFace}{line}AverageFace {avgFace}{line}";
        }
        #endregion

        #region table errors
        private static class PropertyTableErrors {
            public static Message GetTerrainMissing(Point pt) => TerrainMissing.Create(pt.X, pt.Y);
            /// <summary>
            /// GetTerrainMissing fills the X and Y placeholders of this message with the point
            /// where no terrain was found.
            /// </summary>
            public static readonly MessageClass TerrainMissing = new MessageClass(
                identifier: "PropertyTables" + '_' + nameof(TerrainMissing),
                severity: MessageSeverity.Warning,
                textTemplate: @"Missing terrain data near ({X},{Y}).");
        }
        #endregion
    }
}
