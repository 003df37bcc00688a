/*
 * Reads and writes a land-cover classification in an HDF5 file. Parallel "IDs" and "Names"
 * datasets map integer class IDs to names, root attributes hold a GUID and a "Has Raster File"
 * flag, and other float or double datasets of the same length are per-class parameters.
 * ParseLandCoverFile turns these into a Classification and a ParameterSet and leaves out no-data
 * entries. Save writes the same layout, with IDs in sorted order and missing parameter values
 * filled with NoDataValue.
 */
using Geospatial.Rasters.Classifications;
using H5Assist;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Utility.Extensions;
using Utility.Files;

namespace Geospatial.IO
{
    public static class LandCoverReader
    {
        private const string IDsDataset = "IDs";
        private const string NamesDataset = "Names";
        private const string GUIDAttrName = "GUID";
        private const string HasRasterFileAttributeName = "Has Raster File";
        /// <summary>
        /// Written by Save for classes that have no value for a parameter; IsVariableNoData treats
        /// it as no-data when reading.
        /// </summary>
        public const float NoDataValue = -9999.0f;
        public static Classification ParseLandCoverFile(string filename, out ParameterSet vars, out bool hasRasterFile)
        {
            if (!File.Exists(filename))
            {
                throw new NotImplementedException();
            }
            // The reader is disposed once parsing returns; the results are built into new
            // dictionaries and parameters.
            using (H5Reader h5r = new H5Reader(filename))
            {
                return ParseLandCoverFile(h5r, out vars, out hasRasterFile);
            }
        }

        public static Classification ParseLandCoverFile(H5Reader h5r, out ParameterSet vars, out bool hasRasterFile)
        {
            Dictionary<int, string> dictClassifications = new Dictionary<int, string>();
            vars = new ParameterSet();

            // Both datasets must exist, or an exception is thrown before anything is read.
            AssertExpectedDataset(h5r, IDsDataset);
            AssertExpectedDataset(h5r, NamesDataset);

            int[] ids = null;
            h5r.ReadDatasetAs<int>(IDsDataset, ref ids);

            string[] names = null;
            h5r.ReadDataset<string>(NamesDataset, ref names);

            // IDs and names are paired by index, so their lengths must match.
            if (ids == null || names == null || ids.Length != names.Length)
            {
                throw new Exception("Malformed LandCover dataset: Error with IDs/Names datasets. " + h5r.Filename.InParentheses());
            }

            for (int i = 0; i < ids.Length; i++)
            {
                int id = ids[i];
                string name = names[i];
                // A duplicate ID keeps the name that comes last.
                dictClassifications[id] = name;
            }

            string obsolete_guid = "";
            if (h5r.ExistsAsAttribute("/", GUIDAttrName))
            {
                h5r.ReadAttributeScalar("/", GUIDAttrName, ref obsolete_guid);
            }

            string hasRasterFileString = "";
            // When the flag attribute is absent, hasRasterFile defaults to true. A value that
            // bool.TryParse rejects (it accepts "True" or "False" in any case) counts as corrupt.
            if (h5r.TryReadAttributeScalar("/", HasRasterFileAttributeName, ref hasRasterFileString))
            {
                if (!bool.TryParse(hasRasterFileString, out hasRasterFile))
                {
                    throw new Exception("Malformed Land Cover dataset - corrupt attribute " + HasRasterFileAttributeName);
                }
            }
            else
            {
                hasRasterFile = true;
            }

            string[] datasetValues = h5r.GetDatasetNames(Constants.DEFAULT_ROOT_DIRECTORY);
            foreach (string dataset in datasetValues)
            {
                // Every other dataset is a candidate parameter. Datasets that are not float or
                // double, that cannot be read as an array, or whose length differs from the ID
                // count are skipped without error.
                if (dataset.Equals(IDsDataset, StringComparison.InvariantCultureIgnoreCase) ||
                    dataset.Equals(NamesDataset, StringComparison.InvariantCultureIgnoreCase))
                {
                    continue;
                }
                var t = h5r.GetDatasetType(dataset);
                if (t != typeof(float) && t != typeof(double))
                {
                    continue;
                }
                var data = h5r.GetDataset(Constants.DEFAULT_ROOT_DIRECTORY + dataset) as Array;
                if (data == null)
                {
                    continue;
                }
                if (data.Length != ids.Length)
                {
                    continue;
                }

                Dictionary<string, float> dataValues = new Dictionary<string, float>();
                for (int i = 0; i < ids.Length; i++)
                {
                    // Values are keyed by class name, and no-data values are left out. For
                    // example, names ["Forest","Water"] with values [1.5, -9999] give only Forest
                    // → 1.5.
                    float val = Convert.ToSingle(data.GetValue(i));
                    if (!IsVariableNoData(val))
                    {
                        dataValues[names[i]] = val;
                    }
                }
                // The parameter takes the name of its dataset.
                var p = new Parameter(dataset, dataValues);
                vars.Add(p);

            }

            return new Classification(dictClassifications);
        }

        public static bool IsVariableNoData(float value)
        {
            // NaN needs float.IsNaN because NaN never compares equal to itself.
            return value == NoDataValue || value == float.MaxValue || float.IsNaN(value);
        }

        /// <summary>
        /// Saves a Classification table to an HDF5 file
        /// </summary>
        /// <param name="fn"></param>
        /// <param name="cls"></param>
        public static void Save(string fn, Classification cls, List<Parameter> variables = null, bool hasRasterFile = true)
        {
            // The file is deleted first so that the new file starts empty; if
            // FileHelpers.TryDelete reports failure, Save throws before writing.
            if (!FileHelpers.TryDelete(fn))
            {
                throw new Exception("Could not delete file " + fn);
            }
            using (var h5w = new H5Assist.H5Writer(fn))
            {
                // Each save writes a new GUID.
                string guid = Guid.NewGuid().ToString();
                h5w.WriteAttribute("/", GUIDAttrName, guid);

                // bool.ToString gives "True" or "False", which the reader's bool.TryParse accepts.
                h5w.WriteAttribute("/", HasRasterFileAttributeName, hasRasterFile.ToString());

                /* build the two arrays */
                var data_arr = cls.GetAllClassifications();

                // Sorting by ID keeps IDs[i] paired with Names[i]; e.g. {3:"Water",1:"Forest"}
                // gives IDs [1,3] and Names ["Forest","Water"].
                var ordered = data_arr.OrderBy(kvp => kvp.Key).ToList();
                int[] ids = ordered.Select(kvp => kvp.Key).ToArray();
                string[] names = ordered.Select(kvp => kvp.Value).ToArray();

                h5w.WriteArray<int>(IDsDataset, ids);
                h5w.WriteArray<string>(NamesDataset, names);

                if (variables != null)
                {
                    foreach (var clsVar in variables)
                    {
                        // Parameter values are lined up with the sorted names, and a class without
                        // a value gets NoDataValue. For example, Values {Forest: 2} gives [2,
                        // -9999], and the reader drops the -9999 again.
                        float[] values = names.Select(n =>
                        {
                            float f;
                            if (clsVar.Values.TryGetValue(n, out f))
                            {
                                return f;
                            }
                            else
                            {
                                return NoDataValue;
                            }
                        }).ToArray();
                        // Each parameter is written as a float dataset named after the variable,
                        // with one value per class.
                        h5w.WriteArray(clsVar.VariableName, values);
                    }
                }

            }
        }

        private static void AssertExpectedDataset(H5Reader h5r, string dataset)
        {
            if (!h5r.ExistsAsDataset(dataset))
            {
                throw new Exception("Error, expected datataset " + dataset + " did not exist.");
            }
        }
    }
}
