/*
 * Keeps string values in the process-wide MemoryCache with an absolute expiry and mirrors every
 * Set into a JSON file keyed by cache key, so a later instance can restore them. The constructor
 * loads unexpired records from the file into memory; Set writes to memory first, then rewrites the
 * whole file; Get and Exists read memory only. Expired records are skipped on load but stay in the
 * file, since writes only add or replace one key.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Caching;
using Newtonsoft.Json;

namespace DraroTix.XEngineNETWrapperV2.CacheServices
{
    public class PersistentCacheService
    {
        /// <summary>
        /// MemoryCache.Default is shared by every instance in the process, so services built on
        /// different files still see the same keys.
        /// </summary>
        private readonly MemoryCache _cache;
        private readonly string _filePath;

        /// <summary>
        /// Stored shape of one entry in the file; ExpirationUtc holds the absolute instant, not the
        /// remaining seconds.
        /// </summary>
        private class CacheRecord
        {
            public string Value { get; set; }
            public DateTimeOffset ExpirationUtc { get; set; }
        }

        public PersistentCacheService(string filePath)
        {
            _cache = MemoryCache.Default;
            _filePath = filePath;
            LoadFromDisk();
        }

        /// <summary>
        /// segundos is the time to live in seconds; for example, 60 at 12:00:00 UTC expires at
        /// 12:01:00, and that same instant is written to disk.
        /// </summary>
        public void Set(string key, string value, int segundos = 60)
        {
            var expiration = DateTimeOffset.UtcNow.AddSeconds(segundos);

            var policy = new CacheItemPolicy
            {
                AbsoluteExpiration = expiration
            };
            _cache.Set(key, value, policy, regionName: null);

            // Disk errors are only printed to the console, so the in-memory entry stays set even
            // when the file write fails.
            SaveToDisk(key, value, expiration);
        }

        public string Get(string key)
        {
            // Gives null when the key is absent, has expired, or holds a non-string value.
            return _cache.Get(key, regionName: null) as string;
        }

        public bool Exists(string key)
        {
            return Get(key) != null;
        }

        private void SaveToDisk(string key, string value, DateTimeOffset expiration)
        {
            try
            {
                Dictionary<string, CacheRecord> records;
                if (File.Exists(_filePath))
                {
                    string json = File.ReadAllText(_filePath);
                    // A file whose JSON is the literal null deserializes to null, so it falls back
                    // to an empty dictionary instead.
                    records = JsonConvert.DeserializeObject<Dictionary<string, CacheRecord>>(json)
                              ?? new Dictionary<string, CacheRecord>();
                }
                else
                {
                    records = new Dictionary<string, CacheRecord>();
                }

                records[key] = new CacheRecord { Value = value, ExpirationUtc = expiration };
                File.WriteAllText(_filePath, JsonConvert.SerializeObject(records, Formatting.Indented));
            }
            catch (Exception ex)
            {
                Console.WriteLine("⚠️ Error guardando caché en disco: " + ex.Message);
            }
        }

        private void LoadFromDisk()
        {
            try
            {
                if (!File.Exists(_filePath)) return;

                string json = File.ReadAllText(_filePath);
                var records = JsonConvert.DeserializeObject<Dictionary<string, CacheRecord>>(json);
                if (records == null) return;

                foreach (var kvp in records)
                {
                    var key = kvp.Key;
                    var record = kvp.Value;

                    // Drops entries that expired while no instance was running, because an
                    // absolute expiry in the past cannot be cached.
                    if (record.ExpirationUtc <= DateTimeOffset.UtcNow) continue;

                    var policy = new CacheItemPolicy
                    {
                        AbsoluteExpiration = record.ExpirationUtc
                    };
                    _cache.Set(key, record.Value, policy);                   
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("⚠️ Error cargando caché desde disco: " + ex.Message);
            }
        }
    }
}
