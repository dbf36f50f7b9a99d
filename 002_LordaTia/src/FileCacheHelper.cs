using System;
using System.IO;

namespace LordaTia
{
    public class FileCacheHelper
    {
        #region PROPERTIES

        public string CacheFolder { get; private set; }

        #endregion

        #region CONSTRUCTORS

        /// <summary>
        /// CreateDirectory also creates any missing parent folders.
        /// </summary>
        public FileCacheHelper(string folder) 
        {
            if (!Directory.Exists(folder))
            {
                Directory.CreateDirectory(folder);
            }
            CacheFolder = folder;
        }

        public FileCacheHelper()
            : this(Settings.DefaultCacheFolder)
        {
        }

        #endregion

        #region METHODS

        /// <summary>
        /// The cast to uint keeps the key non-negative, so a hash of -1 becomes "4294967295".
        /// Distinct names can share a key. A null value throws.
        /// </summary>
        public string GetCacheHashKey(string value)
        {
            // Maximum hash is 4,294,967,295
            return String.Format("{0}", (uint)value.GetHashCode());
        }

        /// <summary>
        /// cacheName is set even when the file is missing, so the caller can use it to write the
        /// cache entry.
        /// </summary>
        public bool GetCachedFileName(string fileName, out string cacheName)
        {
            cacheName = GetCacheHashKey(fileName);
            return File.Exists(CacheFolder + '\\' + cacheName);
        }

        #endregion
    }
}
