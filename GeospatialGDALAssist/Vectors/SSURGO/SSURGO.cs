/*
 * Reads soil survey data from a vector dataset opened from a file, in two forms. The first is the
 * map-unit polygons of the MUPolygon layer, filtered by an extent and optionally reprojected, with
 * their mukey attribute copied into a DataTable. The second is a tree of map units, components,
 * horizons and texture groups built from SQL queries on the same dataset. ReadMapUnitTableComplete
 * loads each table once and links children into parents from the bottom up, while the private
 * nested routine runs one query per parent row. The object owns the dataset until Dispose, and
 * every layer it opens is disposed after each read.
 */
using System;
using System.Collections.Generic;
using System.Data;

using Geospatial.Vectors;
using Utility.Progress;

namespace Geospatial.GDALAssist.Vectors.SSURGO
{

    #region #

    /// <summary>
    /// Holds the one dataset handle shared by all reads, so every layer and SQL result here comes
    /// from the same source file.
    /// </summary>
    public sealed class SSURGO : IDisposable
    {

        #region Constants

        public const string PolygonDatasetName = "MUPolygon";
        public const string MapUnitKey = "mukey";

        #endregion
        #region Private Data

        /// <summary>
        /// Created in the constructor and released only by Dispose; layers taken from it are
        /// disposed separately after each use.
        /// </summary>
        private readonly VectorDataset _drv;
        public VectorDataset Dataset => _drv;

        #endregion
        #region Public Methods

        public SSURGO(string filename)
        {
            _drv = new VectorDataset(filename);
        }

        /// <summary>
        /// Each call returns a new layer that the caller must dispose; both polygon readers wrap it
        /// in a using block.
        /// </summary>
        public VectorLayer GetPolygonLayer() => 
            _drv.GetLayer(PolygonDatasetName);

        public List<ComplexPolygonCollection> GetPolygons(Extent filterExt, ProgressReporter prog = null)
        {
            // A null reporter is replaced by one that does nothing, so the reads below never need
            // a null check.
            if (prog == null) { prog = ProgressReporter.None(); }
            using (VectorLayer layer = GetPolygonLayer())
            {
                // The layer is disposed when the using block ends, so the returned collections
                // must not depend on it staying open.
                return layer.ReadFeaturesAsPolygonCollections(filterExt, prog: prog);
            }
        }

        /// <summary>
        /// Retrieves and converts the polygons in this dataset to the specified projection.
        /// </summary>
        /// <param name="targetProjection">The projection that the polygons will be converted to.</param>
        /// <param name="table">If provided non-null, the feature attribute table will be copied into this argument.</param>
        /// <param name="prog"></param>
        /// <returns>The polygons, with vertices converted to the specified projection.</returns>
        public List<ComplexPolygonCollection> GetProjectedPolygons(Projection targetProjection, Extent targetExtent, out DataTable table, ProgressReporter prog = null)
        {
            if (prog == null) { prog = ProgressReporter.None(); }
            // Reading is given the first 80 percent of progress, and the reprojection starts at
            // offset 80 with the remaining 0.2 share, so together they cover 0 to 100.
            var subProg = prog.WithProgressModifier(0, 0.8f);
            var tfProg = prog.WithProgressModifier(80, 0.2f);

            using (VectorLayer sourcelayer = GetPolygonLayer())
            {
                Projection sourceProjection = sourcelayer.GetProjection();
                Extent sourceBbox;
                // A finite target extent is converted into the layer's own projection, so the read
                // can filter in source coordinates. Otherwise no spatial filter is effectively
                // applied.
                if (targetExtent.IsFinite())
                {
                    Extent tableExtentInputSRS = targetExtent;
                    sourceBbox = tableExtentInputSRS.Reproject(targetProjection, sourceProjection);
                }
                else
                {
                    sourceBbox = Extent.EffectivelyInfinite;
                }

                // Setup the results DataTable
                table = new DataTable();
                // Only the mukey column is defined, so the table handed back holds one string per
                // feature read, which links polygons to map-unit records.
                table.Columns.Add(new DataColumn(MapUnitKey, typeof(string)));
  
                // read the source data and convert it to a list of polygon collection
                // We will ask for only a few specific columns for use later, and we're choosing not to close the dataset yet
                // since the feature table will remain in memory beyond the scope of the using statement
                List<ComplexPolygonCollection> srcPolygons = sourcelayer.ReadFeaturesAsPolygonCollections(sourceBbox, table, subProg);

                // Reprojection runs on the polygons as read; the source list is not returned, and
                // the transformer is disposed before the layer.
                using (var xform = new ReprojectionTransformer(sourceProjection, targetProjection))
                {
                    List<ComplexPolygonCollection> targetPolygons = xform.Transform(srcPolygons, tfProg);
                    prog.ReportProgress(100);

                    return targetPolygons;
                }  
            }
        }

        #endregion
        #region Private Methods

        /// <summary>
        /// This method reads the various tables in the database that corresponds to map unit attributes.
        /// </summary>
        /// <param name="prog"></param>
        /// <returns></returns>
        private List<MapUnit> QueryMapUnitTable_Old(ProgressReporter prog = null)
        {
            // With this flag false, the chtexture queries below are skipped and each
            // TextureGroup's Textures list stays empty.
            bool useInefficientTable = false;

            if (prog == null) { prog = ProgressReporter.None(); }
            List<MapUnit> mapUnits = new List<MapUnit>();

            const string MapUnitQuery = @"SELECT mapunit.mukey, mapunit.musym, muaggatt.hydgrpdcd FROM mapunit LEFT JOIN muaggatt ON mapunit.mukey=muaggatt.mukey";

            using (VectorLayer mapUnitLayer = _drv.ExecuteSQL(MapUnitQuery))
            {
                DataTable mapTable = mapUnitLayer.GetTable(false, prog);
                for (int iRow = 0; iRow < mapTable.Rows.Count; iRow++)
                {
                    // Integer percentage of map-unit rows done: with 3 rows this reports 0, 33 and
                    // 66 before the final 100. When the table is empty the loop never runs, so
                    // there is no division by zero.
                    prog.ReportProgress(iRow * 100 / mapTable.Rows.Count);
                    DataRow dr = mapTable.Rows[iRow];
                    string muKey = (string)dr["mapunit.mukey"];
                    string muSym = (string)dr["mapunit.musym"];
                    string hydGrp = (string)dr["muaggatt.hydgrpdcd"];

                    MapUnit mapUnit = new MapUnit(muKey, muSym, hydGrp);
                    mapUnits.Add(mapUnit);


                    // One query per map unit, then per component, per horizon and per texture
                    // group, so the query count grows with every row at each level. Each key is
                    // quoted through EscapeSqlLiteral before it is placed in the WHERE clause.
                    string ComponentQuery = @"SELECT cokey, compname, comppct_r, mukey FROM component WHERE mukey='" + EscapeSqlLiteral(muKey) + "'";

                    using (VectorLayer componentLayer = _drv.ExecuteSQL(ComponentQuery))
                    {
                        DataTable comptable = componentLayer.GetTable(false, prog);
                        for (int jRow = 0; jRow < comptable.Rows.Count; jRow++)
                        {
                            DataRow cRow = comptable.Rows[jRow];
                            var ckey = (string)cRow["cokey"];
                            var compName = (string)cRow["compname"];
                            var compPct = (int)cRow["comppct_r"];
                            Component comp = new Component(ckey, compName, compPct);
                            mapUnit.Components.Add(comp);


                            string HorizonQuery = @"SELECT chkey, hzname, hzdept_r, hzdepb_r FROM chorizon WHERE cokey='" + EscapeSqlLiteral(ckey) + "'";

                            using (VectorLayer horizonLayer = _drv.ExecuteSQL(HorizonQuery))
                            {
                                DataTable hztable = horizonLayer.GetTable(false, prog);
                                for (int kRow = 0; kRow < hztable.Rows.Count; kRow++)
                                {
                                    DataRow hzRow = hztable.Rows[kRow];
                                    string hkey = (string)hzRow["chkey"];
                                    string hName = (string)hzRow["hzname"];
                                    int hBegin = (int)hzRow["hzdept_r"];
                                    int hEnd = (int)hzRow["hzdepb_r"];
                                    Horizon hz = new Horizon(hkey, hName, hBegin, hEnd);
                                    comp.Horizons.Add(hz);


                                    string TexGrpQuery = @"SELECT chtgkey, texdesc, texture FROM chtexturegrp WHERE chkey='" + EscapeSqlLiteral(hkey) + "'";

                                    using (VectorLayer texLayer = _drv.ExecuteSQL(TexGrpQuery))
                                    {
                                        DataTable tgtable = texLayer.GetTable(false, prog);
                                        for (int lRow = 0; lRow < tgtable.Rows.Count; lRow++)
                                        {
                                            DataRow tgRow = tgtable.Rows[lRow];
                                            string tgKey = (string)tgRow["chtgkey"];
                                            string tgName = (string)tgRow["texdesc"];
                                            string tgTexture = (string)tgRow["texture"];
                                            TextureGroup tg = new TextureGroup(tgKey, tgName, tgTexture);
                                            hz.TextureGroups.Add(tg);

                                            if (useInefficientTable)
                                            {
                                                string TextqQuery = @"SELECT chtkey, texcl, lieutex FROM chtexture WHERE chtgkey='" + EscapeSqlLiteral(tgKey) + "'";
                                                using (VectorLayer textLayer = _drv.ExecuteSQL(TextqQuery))
                                                {
                                                    var textTable = textLayer.GetTable(false, prog);
                                                    for (int mRow = 0; mRow < textTable.Rows.Count; mRow++)
                                                    {
                                                        DataRow textRow = textTable.Rows[mRow];
                                                        string txkey = (string)textRow["chtkey"];
                                                        string txName = (string)textRow["texcl"];
                                                        string txInLieu = (string)textRow["lieutex"];
                                                        tg.Textures.Add(new Texture(txkey, txName, txInLieu));
                                                    }
                                                }
                                            }

                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Reported once after all nested loops, since the per-row values above stop short of
            // 100.
            prog.ReportProgress(100);

            return mapUnits;
        }

        /// <summary>
        /// Doubles each single quote so a key such as O'Neil becomes O''Neil inside a quoted SQL
        /// literal; a null value is returned as null.
        /// </summary>
        private static string EscapeSqlLiteral(string value) => value?.Replace("'", "''");

        /// <summary>
        /// This method reads and links together all of the collection objects needed to support the MapUnitCollection type.
        /// </summary>
        /// <param name="prog"></param>
        /// <returns></returns>
        public MapUnitCollection ReadMapUnitTableBasic (ProgressReporter prog = null)
        {
            if (prog == null) { prog = ProgressReporter.None(); }

            MapUnitCollection mapUnits = new MapUnitCollection();
            
            const string MapUnitQuery = @"SELECT mapunit.mukey, mapunit.musym, muaggatt.hydgrpdcd FROM mapunit LEFT JOIN muaggatt ON mapunit.mukey=muaggatt.mukey";

            using (VectorLayer mapUnitLayer = _drv.ExecuteSQL(MapUnitQuery))
            {
                DataTable mapTable = mapUnitLayer.GetTable(false, prog);
                mapUnits.AddRange(mapTable);
            }
            
            return mapUnits;
        }

        /// <summary>
        /// This method reads and links together all of the collection objects needed to support the MapUnitCollection type.
        /// </summary>
        /// <param name="prog"></param>
        /// <returns></returns>
        public MapUnitCollection ReadMapUnitTableComplete(ProgressReporter prog = null)
        {
            if (prog == null) { prog = ProgressReporter.None(); }
            // The four shares 0.60, 0.25, 0.05 and 0.10 sum to 1, and each offset is 100 times the
            // sum of the shares before it, giving the stages 0-60, 60-85, 85-90 and 90-100.
            var prog1 = prog.WithProgressModifier(0, 0.60f);
            var prog2 = prog.WithProgressModifier(60, 0.25f);
            var prog3 = prog.WithProgressModifier(85, 0.05f);
            var prog4 = prog.WithProgressModifier(90, 0.10f);

            // Tables are read from the deepest level up, because each Link call below needs its
            // child collection fully loaded first: texture groups before horizons, horizons before
            // components, and components before map units.
            TextureGroupCollection texGroups = new TextureGroupCollection();
            using (VectorLayer layer = this._drv.ExecuteSQL(@"SELECT chtgkey, chkey, texdesc, rvindicator, texture FROM chtexturegrp"))
            {
                var grpTable = layer.GetTable(false, prog1);
                texGroups.AddRange(grpTable);
            }
            prog.ReportProgress(60);

            HorizonCollection horizons = new HorizonCollection();
            using (VectorLayer layer = this._drv.ExecuteSQL(@"SELECT cokey, chkey, hzname, hzdept_r, hzdepb_r FROM chorizon"))
            {
                var table = layer.GetTable(false, prog2);
                horizons.AddRange(table);
            }
            // Runs after all horizon rows are added, so every horizon can be matched with its
            // texture groups in one pass.
            horizons.Link(texGroups);

            ComponentCollection components = new ComponentCollection();
            using (VectorLayer layer = this._drv.ExecuteSQL(@"SELECT mukey, cokey, compname, comppct_r FROM component"))
            {
                var table = layer.GetTable(false, prog3);
                components.AddRange(table);
            }
            components.Link(horizons);

            MapUnitCollection mapUnits = new MapUnitCollection();
            using (VectorLayer layer = this._drv.ExecuteSQL(@"SELECT mapunit.mukey, mapunit.musym, muaggatt.hydgrpdcd FROM mapunit LEFT JOIN muaggatt ON mapunit.mukey=muaggatt.mukey"))
            {
                DataTable mapTable = layer.GetTable(false, prog4);
                mapUnits.AddRange(mapTable);
            }
            // By this point the components already carry their horizons, so this one call
            // completes the whole tree under each map unit.
            mapUnits.Link(components);
            prog.ReportProgress(100);

            return mapUnits;
        }
        #endregion

        public void Dispose()
        {
            this._drv.Dispose();
        }
    }

    #endregion
}
