namespace Geospatial.Features {
    /// <summary>
    /// Could've been a thing to pass into the write and read features to do it in one step
    /// </summary>
    public interface IFeatureLayer {
        /// <summary>
        /// Persists this layer through the given writer; the writer also reads, since
        /// IFeatureWriter extends IFeatureReader.
        /// </summary>
        void Save(IFeatureWriter hw);
        /// <summary>
        /// Lets callers skip Save when nothing changed.
        /// </summary>
        bool NeedsSave();
        void EvictMemory();
    }
    /// <summary>
    /// Reading is split into metadata and features so a layer can be described before its features
    /// are loaded.
    /// </summary>
    public interface IFeatureReader {
        void ReadMetadata(IFeatureLayer ftLayer);
        void ReadFeatures(IFeatureLayer ftLayer);
    }
    public interface IFeatureWriter : IFeatureReader {
        void WriteMetadata(IFeatureLayer ftLayer);
        /// <summary>
        /// Generic over any row type implementing IFeatureRow, so one writer serves every feature
        /// kind.
        /// </summary>
        void WriteFeatures<T>(IList<T> features) where T: IFeatureRow;
    }
}
