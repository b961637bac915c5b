/*
 * Checks that PersistentCacheService writes entries to a file and reloads them, and that it skips
 * entries whose expiration has passed.
 */
using System;
using System.IO;
using System.Runtime.Caching;
using DraroTix.XEngineNETWrapperV2.CacheServices;
using Xunit;

namespace DraroTixXEngineNETWrapperV2.Tests
{
    public class CacheTests
    {
        [Fact]
        public void Entries_survive_a_restart_through_the_file()
        {
            string file = Path.GetTempFileName();
            string key = "cache-" + Guid.NewGuid();
            new PersistentCacheService(file).Set(key, "valor", 60);
            // Removing the key from MemoryCache.Default mimics a restart, so the second instance
            // can only find the value through the file.
            MemoryCache.Default.Remove(key);

            Assert.Equal("valor", new PersistentCacheService(file).Get(key));
        }

        [Fact]
        public void Expired_entries_in_the_file_are_not_loaded()
        {
            string file = Path.GetTempFileName();
            string key = "cache-" + Guid.NewGuid();
            // Writes the file's JSON shape by hand: the key maps to a Value and an ExpirationUtc
            // long in the past.
            File.WriteAllText(file, "{\"" + key + "\":{\"Value\":\"viejo\",\"ExpirationUtc\":\"2000-01-01T00:00:00+00:00\"}}");

            Assert.False(new PersistentCacheService(file).Exists(key));
        }
    }
}
