/*
 * Reads and writes a 2D flow-area mesh stored as one HDF5 group per mesh under a fixed parent
 * group. FromHDF5 reads the perimeter, cell centers, cell-to-face ranges, face endpoints and
 * cells, face internal points and facepoint-to-face ranges, and returns a null mesh with a reason
 * as soon as a dataset is missing or its row count does not match. SaveMesh replaces the whole
 * group, writes version and date attributes, then writes each relation as an [offset, count] table
 * paired with a flattened values table, plus derived data such as face normals and perimeter
 * flags. ExistsAndIsCurrent checks those two attributes, so a mesh saved with the caller's date
 * and the current VERSION counts as current.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.Extensions;
using static Utility.Constants;
using Utility.Progress;
using Geospatial.Vectors;
using H5Assist;



namespace Geospatial.IO.Vectors
{
    /// <summary>
    /// Keeps no state of its own; each method works only through the HDF5 reader or writer it is
    /// given or opens, with all paths built from MakeMeshGroupName.
    /// </summary>
    public static class MeshReader
    {
        /// <summary>
        /// SaveMesh writes VERSION under this attribute and ExistsAndIsCurrent rejects any other
        /// value, so changing VERSION makes every mesh saved earlier read as not current.
        /// </summary>
        const string sVersion = "Version";
        public const string VERSION = "1.0";
        /// <summary>
        /// Holds the caller's mesh date string as given; it is compared, not parsed.
        /// </summary>
        const string sDataDate = "Data Date";

        public const string sCellVolumeElevation = "Cells Volume Elevation";
        public const string sFacesAreaElevation = "Faces Area Elevation";

        /// <summary>
        /// Every mesh group sits directly under this path.
        /// </summary>
        public const string ParentHDFGroupName = "/Geometry/2D Flow Areas";

        /// <summary>
        /// True only when the group exists, its Version equals VERSION and its Data Date equals
        /// meshDate ignoring case in the current culture. Missing attributes fall back to "" and
        /// "No Date", so a group without a Version is never current, and one without a date matches
        /// only a meshDate of "No Date" in any casing.
        /// </summary>
        public static bool ExistsAndIsCurrent(H5Reader hr, string meshname, string meshDate)
        {
            string group;

            group = MakeMeshGroupName(meshname);
            if (hr.ExistsAsGroup(group))
            {
                if (hr.TryReadStringAttributeScalar(group, sVersion, "") != VERSION) return false;
                if (!string.Equals(hr.TryReadStringAttributeScalar(group, sDataDate, "No Date"),
                                        meshDate,
                                        StringComparison.CurrentCultureIgnoreCase)) return false;
                return true;
            }
            return false;
        }

      
        /// <summary>
        /// Opens the file, delegates, and disposes the reader when the call returns, on the
        /// null-mesh paths too.
        /// </summary>
        public static Mesh FromHDF5(string filename, string meshname, ProgressReporter reporter = null)
        {
            using (H5Reader hr = new H5Reader(filename))
            {
                return MeshReader.FromHDF5(hr, meshname, reporter);
            }
        }
      
        /// <summary>
        /// Read HDF5 file for flow area
        /// </summary>
        /// <param name="hr"></param>
        /// <param name="meshname"></param>
        /// <param name="reporter"></param>
        /// <returns></returns>
        public static Mesh FromHDF5(H5Reader hr, string meshname, ProgressReporter reporter = null)
        {
            // A null reporter becomes a no-op one, so the progress calls below need no null
            // checks.
            if (reporter == null) reporter = ProgressReporter.None();

            // Timed only to put the elapsed seconds into the success message.
            System.Diagnostics.Stopwatch sw = System.Diagnostics.Stopwatch.StartNew();
            Mesh mesh = new Mesh();
            // Base failure text; each early return appends its specific reason in parentheses.
            string errormsg = @"Mesh error for " + meshname.InSingleQuotes() + @" in " + hr.Filename.InSingleQuotes() + @". Edit and recompute this mesh.";


            string meshGroupName = MakeMeshGroupName(meshname);

            if (!hr.ExistsAsGroup(meshGroupName)) return Mesh.NullMesh(errormsg, MeshStatus.TargetMissing);

            // Missing or mismatched data returns Mesh.NullMesh with TargetMissing. Any exception
            // inside this block is caught instead and gives back the partly filled mesh with a
            // generic message.
            try
            {
                var attrs = hr.GetAttributeNames(meshGroupName);
                var meshStats = new MeshStatistics();

                mesh.Perimeter = HDF5VectorReader.TryReadSinglePolygon(hr, meshGroupName + @"/Perimeter");
                if (mesh.Perimeter == null) return Mesh.NullMesh(errormsg + @" (Could not read Perimeter data)", MeshStatus.TargetMissing);

                // The center list fixes the cell count; the cell-to-face Info table must have one
                // row per center.
                List<Point> centerPoints = HDF5VectorReader.TryReadPoints(hr, meshGroupName + @"/Cells Center Coordinate");
                if (centerPoints == null) return Mesh.NullMesh(errormsg + @" (Could not read cell coordinates)", MeshStatus.TargetMissing);
                reporter.ReportProgress(5);

                string cell2facenames = meshGroupName + @"/Cells Face and Orientation Info";
                string cell2facevalues = meshGroupName + @"/Cells Face and Orientation Values";

                if (!hr.ExistsAsDataset(cell2facenames) || !hr.ExistsAsDataset(cell2facevalues)) return Mesh.NullMesh(errormsg + @" (Could not read face information)", MeshStatus.TargetMissing);

                // Info holds one row per cell as [start row, face count] into Values, whose column
                // 0 is the face index. Example: Info row [7, 3] gives faces from Values rows 7, 8
                // and 9.
                Int32[,] cell2faceNames = null;
                Int32[,] cell2faceValues = null;
                hr.ReadDataset(cell2facenames, ref cell2faceNames);
                hr.ReadDataset(cell2facevalues, ref cell2faceValues);

                // Only the row count is checked; an offset past the end of Values throws and ends
                // in the catch below.
                if (cell2faceNames.GetLength(0) != centerPoints.Count) return Mesh.NullMesh(errormsg + @" (Mismatched cell/face information)", MeshStatus.TargetMissing);

                // Elements start as default values, so each Cell is filled through a copy and
                // written back at the end of the loop.
                mesh.Cells = new Cell[centerPoints.Count];
                for (int cIdx = 0; cIdx < centerPoints.Count; cIdx++)
                {
                    Cell c = mesh.Cells[cIdx];
                    if (centerPoints.Count > 0) c.Point = centerPoints[cIdx];

                    int indexstart = cell2faceNames[cIdx, 0];
                    int count = cell2faceNames[cIdx, 1];
                    c.Faces = new Int32[count];

                    for (int faceidx = 0; faceidx < count; faceidx++)
                    {
                        // Only the face index is kept; the orientation column is ignored here
                        // because SaveMesh recomputes it from cellA.
                        int face = cell2faceValues[indexstart + faceidx, 0];
                        c.Faces[faceidx] = face;
                    }
                    mesh.Cells[cIdx] = c;
                }
                reporter.ReportProgress(30);

                string face2pointsnames = meshGroupName + @"/Faces FacePoint Indexes";
                string face2cellnames = meshGroupName + @"/Faces Cell Indexes";

                if (!hr.ExistsAsDataset(face2pointsnames) || !hr.ExistsAsDataset(face2cellnames)) return Mesh.NullMesh(errormsg + @" (Could not read face-facepoint information)", MeshStatus.TargetMissing);

                Int32[,] face2facePointIndex = null;
                Int32[,] face2cellIndex = null;
                hr.ReadDataset(face2pointsnames, ref face2facePointIndex);
                hr.ReadDataset(face2cellnames, ref face2cellIndex);

                // Both face tables must have one row per face, and that row index is the face
                // index used by cells and facepoints.
                if (face2facePointIndex.GetLength(0) != face2cellIndex.GetLength(0)) return Mesh.NullMesh(errormsg + @" (Mismatched face indexing information)", MeshStatus.TargetMissing);

                int numFaces = face2facePointIndex.GetLength(0);
                mesh.Faces = new List<Face>(numFaces);
                for (int fIdx = 0; fIdx < numFaces; fIdx++)
                {
                    Face face = new Face()
                    {
                        fpA = face2facePointIndex[fIdx, 0],
                        fpB = face2facePointIndex[fIdx, 1],
                        cellA = face2cellIndex[fIdx, 0],
                        cellB = face2cellIndex[fIdx, 1]
                    };

                    mesh.Faces.Add(face);
                }
                reporter.ReportProgress(55);

                string face2perimetercountsandoffsetnames = meshGroupName + @"/Faces Perimeter Info";
                string face2perimetervaluenames = meshGroupName + @"/Faces Perimeter Values";

                if (!hr.ExistsAsDataset(face2perimetercountsandoffsetnames) || !hr.ExistsAsDataset(face2perimetervaluenames)) return Mesh.NullMesh(errormsg + @" (Could not read face internal points)", MeshStatus.TargetMissing);

                Int32[,] face2perimetercountsandoffset = null;
                double[,] face2perimetervalues = null;
                hr.ReadDataset(face2perimetercountsandoffsetnames, ref face2perimetercountsandoffset);
                hr.ReadDataset(face2perimetervaluenames, ref face2perimetervalues);

                // The Info table must have one row per face read above.
                if (mesh.Faces.Count != face2perimetercountsandoffset.GetLength(0)) return Mesh.NullMesh(errormsg + @" (Mismatched data for face internal points)", MeshStatus.TargetMissing);

                //Each face can have zero or any number of points that are inside the face. E.g. Points that fleshes out the curvy bits of the face that are not determined by the face points
                for (int fIdx = 0; fIdx < mesh.Faces.Count; fIdx++)
                {
                    Face face = mesh.Faces[fIdx];
                    // Row is [offset, count] into the x,y rows of the Values dataset. Example:
                    // [12, 2] reads Values rows 12 and 13; a count of 0 leaves InternalPoints
                    // unset.
                    int prev = face2perimetercountsandoffset[fIdx, 0];
                    int count = face2perimetercountsandoffset[fIdx, 1];
                    if (count > 0)
                    {
                        List<Point> points = new List<Point>();
                        for (int inside = 0; inside < count; inside++)
                        {
                            double x = face2perimetervalues[prev + inside, 0];
                            double y = face2perimetervalues[prev + inside, 1];
                            points.Add(new Point(x, y));
                        }
                        face.InternalPoints = points;
                    }
                }
                reporter.ReportProgress(63);


                //Facepoint Types section
                string pointCoordinates = meshGroupName + @"/FacePoints Coordinate";
                if (!hr.ExistsAsDataset(pointCoordinates)) return Mesh.NullMesh(errormsg + @" (Could not read facepoint coordinates)", MeshStatus.TargetMissing);

                Double[,] facepointCoordinates = null;
                hr.ReadDataset<Double>(pointCoordinates, ref facepointCoordinates);

                // Exactly two columns, x and y, are accepted.
                if (facepointCoordinates.GetLength(1) != 2) return Mesh.NullMesh(errormsg + @" (Malformed facepoint coordinate data)", MeshStatus.TargetMissing);

                Int32 numFacepoint = facepointCoordinates.GetLength(0);

                //1. (numfp x 2) dataset: Index (row) and the offset (col) for each facepoint, and then how many faces are associated with it 
                string fp2cellnames = meshGroupName + @"/FacePoints Face and Orientation Info";
                // Column 0 of Values is the face index; as with cells, the orientation column is
                // not read.
                string fp2cellIndexvalues = meshGroupName + @"/FacePoints Face and Orientation Values";
                Int32[,] facepoint2faceNames = null;
                Int32[,] facepoint2faceValues = null;
                hr.ReadDataset<Int32>(fp2cellnames, ref facepoint2faceNames);
                hr.ReadDataset<Int32>(fp2cellIndexvalues, ref facepoint2faceValues);
                // Only the row count is checked against the coordinate table; offsets into Values
                // are not.
                if (facepoint2faceNames.GetLength(0) != numFacepoint) return Mesh.NullMesh(errormsg + @" (Malformed FacePoints Face and Orientation Info data)", MeshStatus.TargetMissing);

                for (int idxfacepoint = 0; idxfacepoint < numFacepoint; idxfacepoint++)
                {
                    double x = facepointCoordinates[idxfacepoint, 0];
                    double y = facepointCoordinates[idxfacepoint, 1];
                    FacePoint fp = new FacePoint(new Point(x, y));

                    int indexstart = facepoint2faceNames[idxfacepoint, 0];
                    int count = facepoint2faceNames[idxfacepoint, 1];


                    fp.Faces = new Int32[count];
                    //now the different face ids.
                    for (Int32 faceCellIdx = 0; faceCellIdx < count; faceCellIdx++)
                    {
                        Int32 faceId = facepoint2faceValues[indexstart + faceCellIdx, 0];
                        fp.Faces[faceCellIdx] = faceId;
                    }
                    mesh.FacePoints.Add(fp);
                }
                // Reached only when every section above has been read and checked.
                reporter.ReportProgress(100);
                sw.Stop();
                // Milliseconds over 1000.0, so 2345 ms reads as 2.345 seconds.
                mesh.StatusMessage = @"Success: Existing mesh read from hdf file in " + (sw.ElapsedMilliseconds / 1000.0).ToString() + " seconds.";
                mesh.MeshCompletionState = MeshStatus.CompleteWithGeometry;
                return mesh;
            }
            catch (Exception)
            {
                // The exception and its text are dropped; the mesh may still hold sections read
                // before the failure, but TargetMissing marks it as not usable.
                string errm = "Unknown error reading mesh from '" + hr.Filename + "'. Recompute this geometry.";
                mesh.StatusMessage = errm;
                mesh.MeshCompletionState = MeshStatus.TargetMissing;
                return mesh;
            }
        }
      
        /// <summary>
        /// Writes every dataset FromHDF5 reads, plus derived ones it does not read. Returns false
        /// only for an incomplete mesh; writer exceptions propagate. It also changes the mesh
        /// passed in, rewriting each FacePoint's Faces in bearing order.
        /// </summary>
        public static bool SaveMesh(Mesh mesh, H5Writer hw, string meshName, string meshDate, ProgressReporter prog = null)
        {
            System.Diagnostics.Stopwatch sw = System.Diagnostics.Stopwatch.StartNew();
            if (prog == null) prog = ProgressReporter.None();

            // Checked before touching the file, so an existing group survives a rejected save.
            if (!mesh.IsComplete)
            {
                prog.ReportMessage(@"Failed to save mesh " + meshName.InSingleQuotes() + @": Incomplete or has errors.", MessageType.Error);
                return false;
            }
            string meshGroupName = MakeMeshGroupName(meshName);

            // The old group is deleted so no dataset from an earlier save is left beside the new
            // ones.
            if (hw.ExistsAsGroup(meshGroupName)) hw.Delete(meshGroupName);
            hw.CreateGroup(meshGroupName);

            hw.WriteAttribute(meshGroupName, sVersion, VERSION);
            hw.WriteAttribute(meshGroupName, sDataDate, meshDate);

            // These statistics are written only as attributes; FromHDF5 does not read them back.
            var meshStats = mesh.GetMeshStatistics();
            hw.WriteAttribute(meshGroupName, "Cell Maximum Index", meshStats.CellMaximumAreaIndex);
            hw.WriteAttribute(meshGroupName, "Cell Maximum Size", meshStats.CellMaximumArea);
            hw.WriteAttribute(meshGroupName, "Cell Minimum Size", meshStats.CellMinimumArea);
            hw.WriteAttribute(meshGroupName, "Cell Average Size", meshStats.CellAverageArea);

            HDF5VectorReader.WritePolygon(hw, mesh.Perimeter, meshGroupName + @"/" + "Perimeter");
            // Centers are written in cell order, so a row index is the cell index.
            HDF5VectorReader.Write(hw, mesh.Cells.Select(c => c.Point).ToList(), meshGroupName + @"/" + "Cells Center Coordinate");
            prog.ReportProgress(5);

            //merge the cell->face  and the orientation into one matrix. The orientation only has two values.
            // -1 for the perimeter or a clockwise interior face, 1 for a counterclockwise interior face
            int[,] cell2faceNameValue = new int[mesh.CellCount, 2];
            // Flattened (face, orientation) rows; each cell's Info row points into this list.
            // Example: cell 0 with 3 faces gets [0, 3] and cell 1 with 4 faces gets [3, 4].
            List<Tuple<int, int>> cell2faceValues = new List<Tuple<int, int>>();
            for (int cellIdx = 0; cellIdx < mesh.CellCount; cellIdx++)
            {
                Cell c = mesh.Cells[cellIdx];
                // The offset is taken before this cell's rows are appended; a cell with null Faces
                // gets count 0 and adds no rows.
                cell2faceNameValue[cellIdx, 0] = cell2faceValues.Count;
                cell2faceNameValue[cellIdx, 1] = c.Faces?.Count ?? 0;
                if (c.Faces != null)
                {
                    for (int faceIdxIdx = 0; faceIdxIdx < c.Faces.Count; faceIdxIdx++)
                    {
                        int faceIdx = c.Faces[faceIdxIdx];
                        Face face = mesh.Faces[faceIdx];

                        //if the face == perimeter (only has 1 face (the second tuple entry is -1 ...
                        if (c.Faces.Count == 1)
                        {
                            // A cell with a single face gets -1 whichever side of the face it is
                            // on.
                            cell2faceValues.Add(new Tuple<int, int>(faceIdx, -1));// -1 perimeter
                        }
                        else if (face.cellA == cellIdx)
                        {
                            // The cell stored as cellA gets 1, the cell on the cellB side gets -1.
                            cell2faceValues.Add(new Tuple<int, int>(faceIdx, 1));// 1 ccw interior, 
                        }
                        else
                        {
                            cell2faceValues.Add(new Tuple<int, int>(faceIdx, -1));// -1 cw interior,
                        }
                    }
                }
            }

            hw.WriteArray(meshGroupName + @"/" + "Cells Face and Orientation Info", cell2faceNameValue);

            int[,] faceOrientationAndValuesStacked = new int[cell2faceValues.Count, 2];
            for (int i = 0; i < cell2faceValues.Count; i++)
            {
                var faceval = cell2faceValues[i];
                faceOrientationAndValuesStacked[i, 0] = faceval.Item1;
                faceOrientationAndValuesStacked[i, 1] = faceval.Item2;
            }
            hw.WriteArray(meshGroupName + @"/" + "Cells Face and Orientation Values", faceOrientationAndValuesStacked);
            prog.ReportProgress(30);

            // the amount of space required for storing all the faces in the each cell
            int maxCompactSpacing = mesh.Cells.Max(c => c.Faces?.Count ?? 0);

            //Each cell has edgeIndices (into faces) that are stored in a compact array of all the cell's edgeIndices (and length==maxheboundedcell*cellcount), dangling edge/edges are stored with -1
            int[,] cell2facePointIndexes = new int[mesh.CellCount, maxCompactSpacing];
            // The row is filled with -1 first, so a cell with fewer faces than the widest keeps -1
            // in its unused columns. Example: with width 6, a four-face cell stores four
            // facepoints then -1, -1.
            for (int cellIdx = 0; cellIdx < mesh.CellCount; cellIdx++)
            {
                for (int i = 0; i < maxCompactSpacing; i++) cell2facePointIndexes[cellIdx, i] = -1;

                Cell c = mesh.Cells[cellIdx];
                if (c.Faces != null)
                {
                    // A single-face cell stores both endpoints of that face.
                    if (c.Faces.Count == 1)
                    {
                        int faceIdx = c.Faces[0];
                        cell2facePointIndexes[cellIdx, 0] = mesh.Faces[faceIdx].fpA;
                        cell2facePointIndexes[cellIdx, 1] = mesh.Faces[faceIdx].fpB;
                    }
                    else
                    {
                        for (int faceIndIdx = 0; faceIndIdx < c.Faces.Count; faceIndIdx++)
                        {
                            Face face = mesh.Faces[c.Faces[faceIndIdx]];
                            // Otherwise one facepoint per face, chosen by GetFPPrev relative to
                            // this cell, in the order of the cell's faces.
                            cell2facePointIndexes[cellIdx, faceIndIdx] = face.GetFPPrev(cellIdx);
                        }
                    }
                }
            }
            hw.WriteArray(meshGroupName + @"/" + "Cells FacePoint Indexes", cell2facePointIndexes);
            prog.ReportProgress(55);

            //2. (numFaces x 2) dataset : face index to (numfp x 2) each face has a facepointA and facepointB index
            int[,] faces = new int[mesh.FaceCount, 2];

            //3. face to cells array [n faces x 2] where 2 == a face can belong to two cells
            int[,] face2cellIndex = new int[mesh.FaceCount, 2];

            //4. (numFaces x 3 floats) normalUnitVector and face faceLength
            float[,] faceNormalUnitvectorLength = new float[mesh.FaceCount, 3];

            for (int fIdx = 0; fIdx < mesh.FaceCount; fIdx++)
            {
                Face edge = mesh.Faces[fIdx];
                faces[fIdx, 0] = edge.fpA;
                faces[fIdx, 1] = edge.fpB;
                face2cellIndex[fIdx, 0] = edge.cellA;
                face2cellIndex[fIdx, 1] = edge.cellB;

                // The stored normal is the negated perpendicular unit vector of the face segment,
                // saved as float with the segment length in column 2.
                Segment segment = mesh.FaceSegment(fIdx);
                var unitvector = segment.PerpendicularUnitVector();
                faceNormalUnitvectorLength[fIdx, 0] = (float)(-unitvector.X);
                faceNormalUnitvectorLength[fIdx, 1] = (float)(-unitvector.Y);
                faceNormalUnitvectorLength[fIdx, 2] = (float)(segment.Length);
            }

            hw.WriteArray(meshGroupName + @"/" + "Faces FacePoint Indexes", faces);
            hw.WriteArray(meshGroupName + @"/" + "Faces Cell Indexes", face2cellIndex);
            hw.WriteArray(meshGroupName + @"/" + "Faces NormalUnitVector and Length", faceNormalUnitvectorLength);
            prog.ReportProgress(63);

            //merge the face->internal points data into one matrix. First column is the offset into the list of internal points,
            //second column is the internal point count of the face
            int[,] face2PolyPointCountAndOffset = new int[mesh.FaceCount, 2];
            // Offsets are taken before appending, as FromHDF5 expects. Example: faces with 0, 3
            // and 2 internal points get rows [0, 0], [0, 3] and [3, 2].
            List<Point> listPointsInPolylinesBetweenTwoFacePointsForAllFaces = new List<Point>();
            for (int faceIdx = 0; faceIdx < mesh.FaceCount; faceIdx++)
            {
                Face f = mesh.Faces[faceIdx];
                face2PolyPointCountAndOffset[faceIdx, 0] = listPointsInPolylinesBetweenTwoFacePointsForAllFaces.Count;
                face2PolyPointCountAndOffset[faceIdx, 1] = f.InternalPoints?.Count ?? 0;
                if (!f.InternalPoints.IsNullOrEmpty())
                    listPointsInPolylinesBetweenTwoFacePointsForAllFaces.AddRange(f.InternalPoints);

            }
            hw.WriteArray(meshGroupName + @"/" + @"Faces Perimeter Info", face2PolyPointCountAndOffset);
            HDF5VectorReader.Write(hw, listPointsInPolylinesBetweenTwoFacePointsForAllFaces, meshGroupName + @"/Faces Perimeter Values");
            // Facepoints are written in list order, so a row index is the facepoint index that fpA
            // and fpB refer to.
            HDF5VectorReader.Write(hw, mesh.FacePoints.Select(fp => fp.Point).ToList(), meshGroupName + @"/" + @"FacePoints Coordinate");
            prog.ReportProgress(80);

            //merge the list of all cells around each facepoint. First column is the offset into the list, second column is the cell count
            int[,] fp2faceInfo = new int[mesh.FacePointCount, 2];
            // The factor of four only presizes the list.
            List<int> pointfaces = new List<int>(mesh.FacePointCount * 4);
            for (int fpIdx = 0; fpIdx < mesh.FacePointCount; fpIdx++)
            {
                FacePoint fp = mesh.FacePoints[fpIdx];
                List<int> fpCells = mesh.GetCellsAroundFacepoint(fpIdx);

                fp2faceInfo[fpIdx, 0] = pointfaces.Count;
                fp2faceInfo[fpIdx, 1] = fpCells.Count;
                pointfaces.AddRange(fpCells);
            }
            hw.WriteArray(meshGroupName + @"/" + @"FacePoints Cell Info", fp2faceInfo);
            hw.WriteArray(meshGroupName + @"/" + @"FacePoints Cell Index Values", pointfaces.ToArray());

            // One value per facepoint: -1 on the perimeter, 0 inside.
            hw.WriteArray(meshGroupName + @"/" + @"FacePoints Is Perimeter", Enumerable.Range(0, mesh.FacePointCount).Select(fpIdx => mesh.FacePointIsPerimeter(fpIdx) ? -1 : 0).ToArray());

            // Collects, for each facepoint, every face that touches it with the bearing seen
            // leaving that facepoint: at fpA the segment bearing with orientation -1, at fpB the
            // reversed bearing with orientation 1.
            var face2sort = new List<FaceAroundFacePoint>[mesh.FacePointCount];
            for (int i = 0; i < mesh.FaceCount; i++)
            {
                Face f = mesh.Faces[i];
                int tailFP = f.fpA;
                int headFP = f.fpB;
                if (face2sort[tailFP] == null) face2sort[tailFP] = new List<FaceAroundFacePoint>();
                if (face2sort[headFP] == null) face2sort[headFP] = new List<FaceAroundFacePoint>();

                face2sort[tailFP].Add(new FaceAroundFacePoint(i, -1, mesh.FaceSegment(i).Bearing, mesh.FaceIsPerimeter(i)));

                face2sort[headFP].Add(new FaceAroundFacePoint(i, 1, mesh.FaceSegment(i).Reverse().Bearing, mesh.FaceIsPerimeter(i)));

            }

            //sort and build the orientation data
            for (int i = 0; i < mesh.FacePointCount; i++)
            {
                // Orders the faces around the facepoint by bearing, using CompareBearings.
                face2sort[i].Sort(FaceAroundFacePoint.CompareBearings);

                int perimeterCount = 0;
                foreach (var x in face2sort[i]) if (x.isPerimeter) perimeterCount++;

                //rotate the faces so that the perimeter faces come first and last
                if (perimeterCount == 2) //special handling for perimeter points
                {
                    // A perimeter facepoint with only two faces is put in the order of its current
                    // fp.Faces list by swapping if needed.
                    if (face2sort[i].Count == 2)
                    {
                        var idxToFirst = mesh.FacePoints[i].Faces[0];
                        if (face2sort[i][0].faceIndex != idxToFirst)
                        {
                            var temp = face2sort[i][0];
                            face2sort[i][0] = face2sort[i][1];
                            face2sort[i][1] = temp;
                        }
                    }
                    else
                    {
                        // Otherwise the list is rotated head to tail until both ends are perimeter
                        // faces, with at most Count moves. Example: [int1, int2, perimA, perimB]
                        // takes three moves to become [perimB, int1, int2, perimA]. Facepoints
                        // without exactly two perimeter faces keep plain bearing order.
                        int safetyLimit = 0;
                        int safetyLimit2 = face2sort[i].Count;

                        while ((!face2sort[i].First().isPerimeter || !face2sort[i].Last().isPerimeter) && safetyLimit < safetyLimit2)
                        {
                            face2sort[i].Add(face2sort[i].First());
                            face2sort[i].RemoveAt(0);
                            safetyLimit++;
                        }

                    }
                }
            }

            int[,] fp2faceNameValue = new int[mesh.FacePointCount, 2];
            List<Tuple<int, int>> faceOrient = new List<Tuple<int, int>>();

            //Now build the final file out output matrix
            for (int i = 0; i < mesh.FacePointCount; i++)
            {
                List<FaceAroundFacePoint> fp2search = face2sort[i];
                // The count is first set to the number of faces at the facepoint and then replaced
                // by the number of rows appended below from the cells around it.
                fp2faceNameValue[i, 0] = faceOrient.Count;
                fp2faceNameValue[i, 1] = fp2search.Count;

                // Each cell around the facepoint adds its counterclockwise face with the
                // orientation from the sorted list: -1 where the facepoint is the face's fpA, 1
                // where it is fpB. A result of -1 stops adding rows for this facepoint.
                foreach (var cellIdx in mesh.GetCellsAroundFacepoint(i))
                {
                    int ccwFaceIdx = mesh.FaceCCWOfCell(i, cellIdx);
                    if (ccwFaceIdx == -1) break;

                    var idxOrientValue = fp2search.FirstIndexOf(f => f.faceIndex == ccwFaceIdx);
                    faceOrient.Add(new Tuple<int, int>(ccwFaceIdx, fp2search[idxOrientValue].faceOrientation));
                }
                fp2faceNameValue[i, 1] = faceOrient.Count - fp2faceNameValue[i, 0];

                FacePoint fp = mesh.FacePoints[i];

                // The facepoint's face list is replaced by the bearing-sorted order and stored
                // back, so the mesh passed in ends with that order.
                int[] faces2 = new int[fp.Faces.Count];
                fp.Faces = faces2;
                for (int ccwSortedFaces = 0; ccwSortedFaces < fp2search.Count; ccwSortedFaces++)
                {
                    fp.Faces[ccwSortedFaces] = fp2search[ccwSortedFaces].faceIndex;
                }
                mesh.FacePoints[i] = fp;

            }

            hw.WriteArray(meshGroupName + @"/" + "FacePoints Face and Orientation Info", fp2faceNameValue);

            int[,] fp2faceOrientationAndValuesStacked = new int[faceOrient.Count, 2];
            for (int i = 0; i < faceOrient.Count; i++)
            {
                var faceval = faceOrient[i];
                fp2faceOrientationAndValuesStacked[i, 0] = faceval.Item1;
                fp2faceOrientationAndValuesStacked[i, 1] = faceval.Item2;
            }
            hw.WriteArray(meshGroupName + @"/" + "FacePoints Face and Orientation Values", fp2faceOrientationAndValuesStacked);

            prog.ReportProgress(100);
            sw.Stop();


            return true;
        }


        /// <summary>
        /// Example: "Area1" becomes "/Geometry/2D Flow Areas/Area1"; the name is appended as given.
        /// </summary>
        public static string MakeMeshGroupName(string meshname)
        {
            return ParentHDFGroupName + @"/" + meshname;
        }

        /// <summary>
        /// Takes a full group path, such as one from MakeMeshGroupName, not a bare mesh name.
        /// </summary>
        public static string CellMinimumDatset(string meshgroup)
        {
            return meshgroup + @"/" + @"Cells Minimum Elevation";
        }
        /// <summary>
        /// Fills cellMinimum and returns true only when the dataset exists; otherwise returns false
        /// and leaves the array as passed.
        /// </summary>
        public static bool GetCellMinimum(H5Reader hr, string meshgroup, ref float[] cellMinimum)
        {
            string mp = CellMinimumDatset(meshgroup);
            if (hr.ExistsAsDataset(mp)) {
                hr.ReadDataset(mp, ref cellMinimum);
                return true;
            }
            return false;
        }
    }
}
