/*
 * Contract shared by the row, column and indexed caches: file-change check and full clear.
 */
namespace H5Assist.Caching.VB
{
    public interface IH5Cache
    {
        /// <summary>
        /// Shown implementations clear everything when the file's last write time differs.
        /// </summary>
        void VerifyFileDate();
        void Clear();
    }
}
