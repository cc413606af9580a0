/*
 * Gets OAuth 2.0 tokens by posting form values to a token endpoint and deserializing the JSON
 * reply into tokenResponse. Each public method fills a tokenRequest for one grant type and passes
 * it to RequestToken, which makes the only network call. The code-exchange and refresh calls use
 * base_URL plus oauth/token as the endpoint. The client-credentials call uses auth_uri as given.
 * Exceptions are rethrown without wrapping.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Specialized;
using System.Text;
using System.Net;
using System.Data;
using System.Data.SqlClient;
using NorteVo;

namespace SOLMELIN.oAuth
{
    public class oAuthAPI
    {

        /// <summary>
        /// The client-credentials grant always asks for scope api and sends no code, refresh token
        /// or redirect URI.
        /// </summary>
        public tokenResponse GetToken( string auth_uri, string client_id, string client_secret )
        {
            try
            {
                tokenRequest oTokenRequest = new tokenRequest();

                oTokenRequest.auth_uri = auth_uri;
                oTokenRequest.client_id = client_id;
                oTokenRequest.client_secret = client_secret;
                oTokenRequest.grant_type = "client_credentials";
                oTokenRequest.scope = "api";


                // Request/receive auth token (authentication_end-point response)
                return RequestToken( oTokenRequest );
            }
            catch ( Exception ex )
            {
                throw ex;
            }
        }
        /// <summary>
        /// Exchanges an authorization code for tokens. redirect_uri is only sent when it is not
        /// empty.
        /// </summary>
        public tokenResponse GetToken( string authcode, string base_URL, string client_id, string client_secret, string redirect_uri )
        {
            try
            {

                // Exchange auth code for token

                tokenRequest oTokenRequest = new tokenRequest();

                oTokenRequest.auth_uri = base_URL + "oauth/token";
                oTokenRequest.client_id = client_id;
                oTokenRequest.client_secret = client_secret;
                oTokenRequest.grant_type = "authorization_code";
                oTokenRequest.redirect_uri = redirect_uri;
                oTokenRequest.code = authcode;


                // Request/receive auth token (authentication_end-point response)
                return RequestToken( oTokenRequest );
            }
            catch ( Exception ex )
            {
                throw ex;
            }
        }
        
        /// <summary>
        /// Uses the same endpoint as the code exchange. Because refresh_token is set, RequestToken
        /// sends it and never a code.
        /// </summary>
        public tokenResponse RefreshToken( string refreshtoken, string base_URL, string client_id, string client_secret, string redirect_uri )
        {
            try
            {
                // Refresh token

                tokenRequest oTokenRequest = new tokenRequest();

                oTokenRequest.auth_uri = base_URL + "oauth/token";
                oTokenRequest.client_id = client_id;
                oTokenRequest.client_secret = client_secret;
                oTokenRequest.grant_type = "refresh_token";
                oTokenRequest.redirect_uri = redirect_uri;
                oTokenRequest.refresh_token = refreshtoken;

                // Request/receive auth token (authentication_end-point response)
                return RequestToken( oTokenRequest );
            }
            catch ( Exception ex )
            {
                throw ex;
            }
        }

        /// <summary>
        /// Builds the form from the non-empty fields and posts it as form-urlencoded data. Example:
        /// a refresh request sends client_id, client_secret, grant_type, redirect_uri if given, and
        /// refresh_token, but no scope or code.
        /// </summary>
        private tokenResponse RequestToken( tokenRequest TokenRequest )
        {
            
            string responseString = string.Empty;

            ServicePointManager.Expect100Continue = false;

            using ( WebClient client = new NorteVo.VELRIDEXWebClient() )
            {
                // Bypass any local web proxy
                client.Proxy = null;

                var reqparm = new NameValueCollection();
                reqparm["client_id"] = TokenRequest.client_id;
                reqparm["client_secret"] = TokenRequest.client_secret;
                reqparm["grant_type"] = TokenRequest.grant_type;
                if ( !String.IsNullOrEmpty( TokenRequest.scope ) ) reqparm["scope"] = TokenRequest.scope;
                if ( !String.IsNullOrEmpty( TokenRequest.redirect_uri ) ) reqparm["redirect_uri"] = TokenRequest.redirect_uri;

                // A refresh token takes precedence: code is added only when no refresh token is
                // present.
                if ( !String.IsNullOrEmpty( TokenRequest.refresh_token ) ) reqparm["refresh_token"] = TokenRequest.refresh_token;
                else
                {
                    if ( !String.IsNullOrEmpty( TokenRequest.code ) ) reqparm["code"] = TokenRequest.code;
                }

                byte[] response = client.UploadValues( TokenRequest.auth_uri, "POST", reqparm );

                var jsonSerialiser = new System.Web.Script.Serialization.JavaScriptSerializer();
                // The reply bytes are decoded with Encoding.Default before JSON parsing.
                var objText = Encoding.Default.GetString( response );

                tokenResponse TokenResponse = jsonSerialiser.Deserialize<tokenResponse>( objText );
                return TokenResponse;
            }

        }

    }
}
