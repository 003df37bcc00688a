/*
 * Converts lists of objects to and from an HDF5 folder by reflection. Properties marked with
 * ColumnNameAttribute become fields of one compound dataset (named "Attributes" by default), and
 * ComplexColumnAttribute properties are flattened into the same table, with their prefix added in
 * front of the nested column names. Vector and mesh properties marked with DatasetNameAttribute
 * are handled apart from the table, in datasets or groups of their own. Write builds a Table with
 * one row per feature, fills its columns through ExpandFeatures, writes it, then calls
 * WriteExtraDatasets. Read reverses this: it creates instances with new T(), fills columns through
 * ReadColumnsRecursive, then loads vector and mesh data. Index i in the list always matches row i
 * of every dataset, so both sides depend on list order.
 */
using Geospatial.IO.Vectors;
using Geospatial.Vectors;
using H5Assist;
using H5Assist.Identifiers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Utility.Extensions;

namespace Geospatial.IO
{
    public static class FeatureIO
    {
        /// <summary>
        /// Writes the features under folder. The attribute table goes to folder + attrDataset, and
        /// each DatasetName property goes to a dataset next to it. An empty or null list deletes
        /// the whole folder by default.
        /// </summary>
        public static void Write<T>(H5Writer h5w, string folder, IList<T> features, bool deleteFolderIfNoFeatures = true, string attrDataset = "Attributes")
        {
            // Appends a trailing slash so the paths below join cleanly, e.g. "Features" becomes
            // "Features/" and the table goes to "Features/Attributes".
            if (!folder.EndsWith("/"))
            {
                folder += "/";
            }

            string attr_dset = folder + attrDataset;

            if(features.IsNullOrEmpty())
            {
                if (deleteFolderIfNoFeatures)
                {
                    h5w.Delete(folder);
                }
                else
                {
                    h5w.Delete(attr_dset);
                    throw new NotImplementedException("Need to reflect into the object to make sure we're deleting accompanying datasets correctly.");
                }
                return;
            }

            // Rows are created before any column exists. Table.AddColumn then widens every
            // existing row, so after ExpandFeatures row j holds the values of features[j].
            Table tbl = new Table();

            for (int i = 0; i < features.Count; i++)
            {
                tbl.AddRow();
            }

            ExpandFeatures(features, tbl);
            // If T has no ColumnName properties, the table has no columns and
            // Table.WriteCompoundDataset deletes attr_dset instead of writing it.
            tbl.WriteCompoundDataset(h5w, attr_dset);

            WriteExtraDatasets<T>(h5w, features, folder);
        }
        /// <summary>
        /// Reads features from folder and returns one new T per element of the one-dimensional
        /// attribute table. A missing table, a table with more than one dimension, or a table with
        /// zero length gives an empty list rather than an exception.
        /// </summary>
        public static List<T> Read<T>(H5Reader h5r, string folder, string attrDataset = "Attributes") where T : new()
        {
            List<T> ret = new List<T>();

            if (!folder.EndsWith("/"))
            {
                folder += "/";
            }

            string attr_dset = folder + attrDataset;
            if (!h5r.ExistsAsDataset(attr_dset))
            {
                return ret;
            }

            long[] dims = h5r.GetDatasetDimensions(attr_dset);
            if (dims.Length != 1)
            {
                return ret;
            }
            else if (dims[0] == 0)
            {
                return ret;
            }

            // Compound fields are keyed by definition, and columns are later matched to properties
            // by the field's Name.
            Dictionary<CompoundFieldDefinition, Array> table = h5r.ReadCompoundElements(attr_dset);

            for (int i = 0; i < dims[0]; i++)
            {
                // The instances must exist before columns are read, because ReadColumnsRecursive
                // sets values on them. Any object behind a ComplexColumn property must also be
                // created by T's constructor.
                ret.Add(new T());
            }
            ReadColumnsRecursive(ret, table);

            // Second pass: properties with a DatasetNameAttribute load their data from folder +
            // DatasetName, one item per feature, in the same order as the table rows.
            System.Reflection.PropertyInfo[] props = typeof(T).GetProperties();
            foreach(var prop in props)
            {
                foreach(var attr in prop.GetCustomAttributes())
                {
                    DatasetNameAttribute dna = attr as DatasetNameAttribute;
                    if (dna != null)
                    {
                        Type type = prop.PropertyType;
                        if(!string.IsNullOrEmpty(dna.DatasetName))
                        {
                            string dset = folder + dna.DatasetName;
                            if (type == typeof(Polyline))
                            {
                                List<Polyline> items = HDF5VectorReader.TryReadPolylines(h5r, dset);
                                // SetProperties assigns the items by index, and only when the
                                // reader returned a list whose length equals the feature count.
                                SetProperties(ret, items, prop, dna.Optional);
                            }
                            else if (type == typeof(Polygon))
                            {
                                List<Polygon> items = HDF5VectorReader.TryReadPolygons(h5r, dset);
                                SetProperties(ret, items, prop, dna.Optional);
                            }
                            else if (type == typeof(PairedData.StationElevationProfile))
                            {
                                List<PairedData.StationElevationProfile> items = HDF5VectorReader.TryReadProfiles(h5r, dset);
                                SetProperties(ret, items, prop, dna.Optional);
                            }
                            else if (type == typeof(PointCollection))
                            {
                                List<PointCollection> items = HDF5VectorReader.TryReadPointCollection(h5r, dset);
                                SetProperties(ret, items, prop, dna.Optional);
                            }
                            else if (type == typeof(Mesh) && dna.DatasetName.StartsWith("$"))
                            {
                                string s_prop_name = dna.DatasetName.Substring(1);
                                // The referenced property must be a string. If none matches, the
                                // attribute is skipped and the mesh property stays unset.
                                var prop_id = Array.FindIndex<System.Reflection.PropertyInfo>(props, (p) => { return p.Name == s_prop_name && p.PropertyType == typeof(string); });
                                if(prop_id < 0)
                                {
                                    /* not a valid mesh prop */
                                    continue;
                                }
                                var prop_mesh = props[prop_id];


                                for (int i = 0; i < ret.Count; i++)
                                {
                                    var r = ret[i];
                                    string gname = prop_mesh.GetValue(r) as string;
                                    // Features with a null or empty group path get no mesh.
                                    if(string.IsNullOrEmpty(gname))
                                    {
                                        continue;
                                    }
                                    var loaded = MeshReader.FromHDF5(h5r, gname);
                                    prop.SetValue(r, loaded);

                                }

                            }
                        }
                    }
                }
            }

            return ret;

        }

        /// <summary>
        /// Adds one table column per ColumnName property and fills it from every feature. The
        /// properties are taken from the runtime type of the first element, so every element is
        /// read through that type's properties. The list must be non-empty, and its first element
        /// must be non-null.
        /// </summary>
        private static void ExpandFeatures<T>(IList<T> features, Table table, string prefix = "")
        {
            // An empty list has no first element to choose properties from, so it is rejected.
            // Write only calls this with at least one feature, and the nested calls pass lists of
            // the same length.
            if (features.IsNullOrEmpty())
            {
                throw new Exception();
            }

            T t = features.First();

            System.Reflection.PropertyInfo[] props = t.GetType().GetProperties();

            for (int i = 0; i < props.Length; i++)
            {
                var prop = props[i];
                foreach (var attr in prop.GetCustomAttributes())
                {
                    ColumnNameAttribute cna = attr as ColumnNameAttribute;
                    if (cna != null)
                    {
                        string name = cna.ColumnName;
                        if (string.IsNullOrEmpty(name))
                        {
                            throw new Exception("Warning: No column name provided for property " + prop.Name);
                        }

                        /* prepend the accumulated prefix */
                        name = prefix + name;

                        Type prop_t = prop.PropertyType;
                        // Primitive and string properties are stored as they are, with the column
                        // type equal to the property type. Table.WriteCompoundDataset sizes string
                        // fields to the longest value in the column.
                        if (prop_t.IsPrimitive && !prop_t.IsEnum || prop_t == typeof(string))
                        {
                            // AddColumn returns the new column's index, and the loop fills that
                            // cell in each row.
                            int colid = table.AddColumn(name, prop_t);
                            for (int j = 0; j < features.Count; j++)
                            {
                                table.GetRow(j)[colid] = prop.GetValue(features[j]);
                            }

                        }
                        else if (prop_t.IsEnum)
                        {
                            // Enums are written as strings: the serialized name that
                            // AliasAttribute gives for each value. ReadColumnsRecursive turns
                            // these names back into enum values.
                            var dict = AliasAttribute.GetEnumSerializedNames(prop_t);
                            int colid = table.AddColumn(name, typeof(string));
                            for (int j = 0; j < features.Count; j++)
                            {
                                table.GetRow(j)[colid] = dict[prop.GetValue(features[j])];
                            }
                        }
                        else
                        {
                            throw new Exception("Cannot parse column type " + prop_t + ", " + name + " (Must be a primitive, string, or enum.");
                        }
                    }
                    else
                    {
                        ComplexColumnAttribute ccd = attr as ComplexColumnAttribute;
                        if (ccd != null)
                        {
                            Type prop_t = prop.PropertyType;
                            // Collects the nested object of each feature, in feature order, so
                            // that the recursive call writes its columns into the matching rows.
                            List<object> objs = features.Select(a => prop.GetValue(a)).ToList();

                            string prefix_prepend = ccd.ColumnNamePrefix;
                            // Recurses with the extended prefix. The nested objects come in as a
                            // list of object, so their properties are found from the runtime type
                            // of the first one.
                            ExpandFeatures(objs, table, prefix + prefix_prepend);

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes extra datasets that are not part of the compound table, 
        /// for example, vectors (polylines, polygons, profiles, meshes)
        /// </summary>
        /// <typeparam name="T">Type of objects to write</typeparam>
        /// <param name="h5w">The HDF5File to write the extra datasets to</param>
        /// <param name="features">The vector features datasets to write</param>
        /// <param name="folder">Should have the same value that was passed to Write(...)</param>
        private static void WriteExtraDatasets<T>(H5Writer h5w, IList<T> features, string folder)
        {
            // Callers may pass the folder with or without a slash; Write already adds one, and
            // this check keeps the paths right in either case.
            if (!folder.EndsWith("/"))
            {
                folder += "/";
            }

            // Uses the static type T, not the runtime type; ExpandFeatures uses the runtime type
            // of the first element.
            System.Reflection.PropertyInfo[] props = typeof(T).GetProperties();
            foreach (var prop in props)
            {
                foreach (var attr in prop.GetCustomAttributes())
                {
                    DatasetNameAttribute dna = attr as DatasetNameAttribute;
                    if (dna != null)
                    {
                        Type type = prop.PropertyType;
                        if (!string.IsNullOrEmpty(dna.DatasetName))
                        {
                            string dset = folder + dna.DatasetName;
                            // Each vector type is gathered into one list with an entry per
                            // feature, and a property that is not set gives a null entry at that
                            // position. The list is written as one dataset, so Read can assign the
                            // items back by index.
                            if (type == typeof(Polyline))
                            {
                                List<Polyline> items = new List<Polyline>();
                                for (int i = 0; i < features.Count; i++)
                                {
                                    items.Add(prop.GetValue(features[i]) as Polyline);
                                }
                                HDF5VectorReader.Write(h5w, items, dset);
                            }
                            else if (type == typeof(Polygon))
                            {
                                List<Polygon> items = new List<Polygon>();
                                for (int i = 0; i < features.Count; i++)
                                {
                                    items.Add(prop.GetValue(features[i]) as Polygon);
                                }
                                HDF5VectorReader.Write(h5w, items, dset);
                            }
                            else if (type == typeof(PairedData.StationElevationProfile))
                            {
                                List<PairedData.StationElevationProfile> items = new List<PairedData.StationElevationProfile>();
                                for (int i = 0; i < features.Count; i++)
                                {
                                    items.Add(prop.GetValue(features[i]) as PairedData.StationElevationProfile);
                                }
                                HDF5VectorReader.Write(h5w, items, dset);
                            }
                            else if (type == typeof(PointCollection))
                            {
                            }

                            else if (type == typeof(Mesh) && dna.DatasetName.StartsWith("$"))
                            {
                                // Same "$" convention as in Read: the rest of DatasetName names a
                                // string property that gives each feature's mesh group path.
                                string s_prop_name = dna.DatasetName.Substring(1);
                                var prop_id = Array.FindIndex<System.Reflection.PropertyInfo>(props, (p) => { return p.Name == s_prop_name && p.PropertyType == typeof(string); });
                                if (prop_id < 0)
                                {
                                    /* not a valid mesh prop */
                                    continue;
                                }
                                var prop_mesh = props[prop_id];


                                for (int i = 0; i < features.Count; i++)
                                {
                                    var r = features[i];
                                    string gname = prop_mesh.GetValue(r) as string;
                                    // Features with no group path or a null mesh are skipped, so
                                    // only the meshes that are present get written.
                                    if (string.IsNullOrEmpty(gname))
                                    {
                                        continue;
                                    }
                                    var mesh = prop.GetValue(r) as Mesh;
                                    if (mesh != null)
                                    {
                                        MeshReader.SaveMesh(mesh, h5w, gname, DateTime.Now.ToString(), null);
                                    }
                                }

                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Sets ColumnName properties on every object from the matching prefixed field of the
        /// compound table, then recurses into ComplexColumn properties with the extended prefix.
        /// Properties are taken from the runtime type of the first object, which must not be null.
        /// This means nested objects must already be created by the parent's constructor.
        /// </summary>
        private static void ReadColumnsRecursive<T>(List<T> baseObjects, Dictionary<CompoundFieldDefinition, Array> compoundTable, string prefix = "", bool forceOptional = false)
        {
            T t = baseObjects.FirstOrDefault();
            if (t == null)
            {
                throw new ArgumentNullException("Need to instantiate properties marked as ComplexColumn.");
            }

            System.Reflection.PropertyInfo[] props = t.GetType().GetProperties();

            for (int i = 0; i < props.Length; i++)
            {
                var prop = props[i];
                // Properties with no setter are skipped entirely. This includes ComplexColumn
                // properties, so a nested object is only filled when its property also has a
                // setter.
                if (prop.SetMethod == null)
                {
                    continue;
                }
                {

                    foreach (var attr in prop.GetCustomAttributes())
                    {
                        ColumnNameAttribute cna = attr as ColumnNameAttribute;
                        if (cna != null)
                        {
                            string colName = cna.ColumnName;
                            if (!string.IsNullOrEmpty(colName))
                            {
                                colName = prefix + colName;
                                // When no field has the prefixed name, the default KeyValuePair is
                                // returned. The property then keeps its constructed value, so
                                // files that lack a column still load.
                                var column = compoundTable.FirstOrDefault(kvp => { return kvp.Key.Name == colName; });
                                if (column.Key == null || column.Value == null)
                                {
                                    continue;
                                }
                                Type prop_t = prop.PropertyType;
                                if (prop_t.IsPrimitive && !prop_t.IsEnum || prop_t == typeof(string))
                                {
                                    // Element i of the column array goes to object i.
                                    for (int col = 0; col < baseObjects.Count; col++)
                                    {
                                        prop.SetValue(baseObjects[col], column.Value.GetValue(col));
                                    }
                                }
                                else if (prop_t.IsEnum)
                                {
                                    // Maps each AliasAttribute alias back to its enum value, e.g.
                                    // an enum member with alias "Open" is stored as "Open" and
                                    // read back as that member.
                                    Dictionary<string, object> aliasToEnums = new Dictionary<string, object>();
                                    var enum_members = Enum.GetValues(prop_t);
                                    foreach (var enum_member in enum_members)
                                    {
                                        var mi = prop_t.GetMember(enum_member.ToString()).FirstOrDefault();
                                        if (mi != null)
                                        {
                                            AliasAttribute alias = mi.GetCustomAttribute(typeof(AliasAttribute)) as AliasAttribute;
                                            if (alias != null)
                                            {
                                                aliasToEnums[alias.Alias] = enum_member;
                                            }
                                        }
                                    }
                                    for (int col = 0; col < baseObjects.Count; col++)
                                    {
                                        string str_value = column.Value.GetValue(col).ToString();
                                        if (aliasToEnums.ContainsKey(str_value))
                                        {
                                            prop.SetValue(baseObjects[col], aliasToEnums[str_value]);
                                        }
                                        else
                                        {
                                            // Strings that are not aliases are parsed as enum
                                            // member names. Enum.Parse throws on a name it does
                                            // not know.
                                            prop.SetValue(baseObjects[col], Enum.Parse(prop_t, str_value));
                                        }
                                    }
                                }
                                else
                                {
                                    throw new Exception("Cannot parse column type " + prop_t + ", " + colName);
                                }
                            }
                        }
                        else
                        {
                            ComplexColumnAttribute ccd = attr as ComplexColumnAttribute;
                            if (ccd != null)
                            {
                                Type prop_t = prop.PropertyType;
                                bool optional = ccd.Optional || forceOptional;
                                {
                                    /* enumerate the base objects */
                                    List<object> objs = baseObjects.Select(a => prop.GetValue(a)).ToList();

                                    string prefix_prepend = ccd.ColumnNamePrefix;

                                    ReadColumnsRecursive(objs, compoundTable, prefix + prefix_prepend, optional);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Assigns items[i] to the property of objects[i]. A null list or a length mismatch leaves
        /// all the objects unchanged, with no error.
        /// </summary>
        private static void SetProperties<T, K>(List<T> objects, List<K> items, System.Reflection.PropertyInfo prop, bool optional)
        {
            if (items == null)
            {
                return;
            }
            if (items.Count != objects.Count)
            {
                return;
            }
            for (int i = 0; i < objects.Count; i++)
            {
                prop.SetValue(objects[i], items[i]);
            }
        }
    }
}
