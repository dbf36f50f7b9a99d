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
        /// A 32-bit FNV-1a hash of the name, computed here so that the key stays the same across
        /// runs and runtimes (String.GetHashCode may not). Distinct names can share a key. A null
        /// value throws.
        /// </summary>
        public string GetCacheHashKey(string value)
        {
            // Maximum hash is 4,294,967,295
            uint hash = 2166136261;
            foreach (char c in value)
                hash = (hash ^ c) * 16777619;
            return String.Format("{0}", hash);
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
