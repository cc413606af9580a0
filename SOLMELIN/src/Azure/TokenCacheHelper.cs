using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using Microsoft.Identity.Client;

/// <summary>
/// Helper class to serialize the Token Cache
/// </summary>
namespace SOLMELIN.Azure
{
    public class TokenCacheHelper
    {
        public readonly string CacheFilePath;
        private readonly object FileLock = new object();

        public TokenCacheHelper(string cacheFileName)
        {
            CacheFilePath = System.Reflection.Assembly.GetExecutingAssembly().Location + "msalcache_" + cacheFileName + ".bin3";
        }

        public void BeforeAccessNotification(TokenCacheNotificationArgs args)
        {
            lock (FileLock)
            {
                try
                {
                    args.TokenCache.DeserializeMsalV3(File.Exists(CacheFilePath)
                            ? ProtectedData.Unprotect(File.ReadAllBytes(CacheFilePath),
                                                      null,
                                                      DataProtectionScope.CurrentUser)
                            : null);
                }
                catch (CryptographicException)
                {
                    File.Delete(CacheFilePath); // Corrupted cache file
                    // no need to show error here, cache file will be populated after login, which will be notified
                }
                catch (Exception)
                {
                    throw; // Unknown issue
                }
            }
        }

        public void AfterAccessNotification(TokenCacheNotificationArgs args)
        {
            if (args.HasStateChanged)
            {
                lock (FileLock)
                {
                    File.WriteAllBytes(CacheFilePath, ProtectedData.Protect(args.TokenCache.SerializeMsalV3(), null, DataProtectionScope.CurrentUser));
                }
            }
        }

        /// <summary>
        /// Registers the callback functions for serializing the token cache
        /// </summary>
        /// <param name="tokenCache"></param>
        public void EnableSerialization(ITokenCache tokenCache)
        {
            tokenCache.SetBeforeAccess(BeforeAccessNotification);
            tokenCache.SetAfterAccess(AfterAccessNotification);
        }


    }
}
