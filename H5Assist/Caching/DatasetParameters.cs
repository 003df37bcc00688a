/*
 * Holds a dataset's name, shape and chunk shape; ElementsPerChunk multiplies the chunk dimensions,
 * so chunk dimensions [100, 8] give 800.
 */
namespace H5Assist.Caching;

public struct DatasetParameters
{
    public string Name;
    public long[] Dimensions;
    public long[] ChunkDimensions;

    public long ElementsPerChunk
    {
        get
        {
            long n = 1;
            for (int i = 0; i < ChunkDimensions.Length; i++) n *= ChunkDimensions[i];
            return n;
        }
    }
}
