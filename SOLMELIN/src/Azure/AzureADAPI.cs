/*
 * Signs a user in and out of Azure AD through MSAL as a public client. The constructor builds the
 * client app for one tenant and attaches a TokenCacheHelper, so tokens persist in a file encrypted
 * for the current user and later runs can sign in without a prompt. Login tries the cached account
 * silently first and falls back to an interactive account picker. Logout removes the first cached
 * account.
 */
using Microsoft.Identity.Client;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
namespace SOLMELIN.Azure
{
    public class AzureADAPI
    {
        private TokenCacheHelper tokenCacheHelper;
        private string ClientId;
        private string Tenant;
        private string Authority = "https://login.microsoftonline.com/";
        private IPublicClientApplication clientApp;
        private string[] scopes = { "user.read" };

        /// <summary>
        /// cacheFileName becomes part of the cache file path, so instances with different names
        /// keep separate sign-ins.
        /// </summary>
        public AzureADAPI(string clientId, string tenant, string cacheFileName)
        {
            this.ClientId = clientId;
            this.Tenant = tenant;
            Authority += tenant;
            clientApp = PublicClientApplicationBuilder.Create(ClientId)
            .WithRedirectUri("https://login.microsoftonline.com/common/oauth2/nativeclient")
            .WithAuthority(AzureCloudInstance.AzurePublic, Tenant).Build();
            tokenCacheHelper = new TokenCacheHelper(cacheFileName);
            // This must run before any token call so that GetAccountsAsync and AcquireTokenSilent
            // can read the accounts saved by earlier runs.
            tokenCacheHelper.EnableSerialization(clientApp.UserTokenCache);
        }
        public async Task<AuthenticationResult> Login()
        {
            AuthenticationResult authResult = null;
            var accounts = await clientApp.GetAccountsAsync();
            var firstAccount = accounts.FirstOrDefault();

            try
            {
                // With no cached account, firstAccount is null, which MSAL reports as a
                // UI-required case, so the first login goes interactive.
                authResult = await clientApp.AcquireTokenSilent(scopes, firstAccount).ExecuteAsync();
            }
            catch (MsalUiRequiredException)
            {
                // If can't get access silently, try with a prompt
                try {
                    authResult = await clientApp.AcquireTokenInteractive(scopes)
                                                .WithAccount(accounts.FirstOrDefault())
                                                .WithPrompt(Prompt.SelectAccount)
                                                .ExecuteAsync();
                } catch(MsalException msalex) {
                    // Only MSAL errors from the interactive call are wrapped here; the later catch
                    // covers just the silent call, not this handler.
                    throw new Exception("Error Acquiring Token:" + msalex.Message);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error Acquiring Token Silently: " + ex.Message);
            }
            return authResult;
        }
        /// <summary>
        /// Returns true whether or not an account existed. The helper rewrites the cache file once
        /// the removal changes the cache.
        /// </summary>
        public async Task<bool> Logout() {
            IEnumerable<IAccount> accounts = await clientApp.GetAccountsAsync();
            if (accounts.Any()) {
                try {
                    await clientApp.RemoveAsync(accounts.FirstOrDefault());
                } catch (MsalException ex) {
                    throw new Exception("Error signing-out user: " + ex.Message);
                }
            }
            return true;
        }
    }
}
