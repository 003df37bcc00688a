/*
 * Owns a file path, which defaults to a fresh temp file, and deletes that file on Dispose or
 * finalization.
 */
using System.IO;

namespace Utility
{
    public sealed class TempFile : System.IDisposable
    {
        private string _path;

        public TempFile() : this(System.IO.Path.GetTempFileName()) { }

        public TempFile(string path)
        {
            if (string.IsNullOrEmpty(path)) throw new System.ArgumentNullException("path");

            _path = path;
        }

        public string Path
        {
            get
            {
                // A null path marks the object as disposed, so Path throws once the file has been
                // released.
                if (_path == null) throw new System.ObjectDisposedException(GetType().Name);

                return _path;
            }
        }

        ~TempFile() { Dispose(false); }

        public void Dispose() { Dispose(true); }

        private void Dispose(bool disposing)
        {
            if (disposing) System.GC.SuppressFinalize(this);

            if (_path != null)
            {
                // Delete failures are swallowed and the path is still cleared, so a second dispose
                // does nothing.
                try { File.Delete(_path); } catch { }
                _path = null;
            }
        }
    }
}
