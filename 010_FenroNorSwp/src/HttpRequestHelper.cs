using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using FenroNor.PlantToolsCommon;
using Microsoft.VisualBasic;


namespace FenroNor.Swp
{
    public static class HttpRequestHelper
    {
        public const string HttpHeaderNoEncryption = "NoEncryption";
        public const string HttpHeaderRequestType = "RequestType";
        public const string HttpHeaderExpirationDate = "ExpirationDate";
        public const string HttpHeaderRentalDates = "RentalDates";
        public const string HttpHeaderResetBorrowedLicenses = "ResetBorrowedLicenses";
        public const string HttpHeaderCurrentProductVersion = "CurrentVersion";
        public const string HttpHeaderRequestVersion = "RequestVersion";

        public const string HttpHeaderUserName = "UserName";
        public const string HttpHeaderMachineName = "MachineName";
        

        internal static HttpWebRequest PrepareHttpRequest(string serverURL, ServerRequest serverRequest,
            IConnectionSettings connSettings, Dictionary<string, string> headerValueDict)
        {
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(serverURL);
            httpRequest.ServicePoint.Expect100Continue = false;

            // always add 'NoEncryption' as header value to tell server that data doesn't need encryption (if at all)
            httpRequest.Headers.Add(HttpHeaderNoEncryption, "1");

            if (headerValueDict != null)
            {
                foreach (var kvPair in headerValueDict)
                    httpRequest.Headers.Add(kvPair.Key, kvPair.Value);
            }
            
            // check the proxy settings                    
            if ((connSettings != null) && (connSettings.ProxySettingsType != ProxySettingsType.None))
            {
                var webProxy = httpRequest.Proxy; // the default proxy
                if (connSettings.ProxySettingsType == ProxySettingsType.Custom)
                {
                    // create a custom proxy
                    webProxy = new WebProxy(connSettings.ProxyServerName, connSettings.ProxyServerPort);
                }

                // setup credentials
                if (webProxy != null)
                {
                    if (connSettings.UseSpecificCredentials)
                    {
                        // use the specified username and password as credentials for the proxy
                        webProxy.Credentials = new NetworkCredential(connSettings.UserName, connSettings.Password);
                    }
                    else
                    {
                        // use the default network credentials
                        webProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                    }
                }

                // set the proxy to the created one
                httpRequest.Proxy = webProxy;
            }
            
            // check if the request data is available
            if (serverRequest != null)
            {
                httpRequest.Headers.Add(HttpHeaderRequestType, serverRequest.RequestType.ToString());
                
                string xmlDataString = serverRequest.GetAsString();

                // pass it to the request object
                if (!String.IsNullOrEmpty(xmlDataString))
                {
                    // convert the string into a bytearray      
                    byte[] data = Encoding.UTF8.GetBytes(xmlDataString);

                    // set up the request object
                    httpRequest.ContentType = "application/x-www-form-urlencoded";
                    httpRequest.Method = "POST";
                    httpRequest.ContentLength = data.Length;

                    // pass the data to the request
                    Stream requestStream = httpRequest.GetRequestStream();
                    requestStream.Write(data, 0, data.Length);
                    requestStream.Close();
                }
            }
            return httpRequest;
        }

        internal static HttpWebRequest PrepareHttpRequest(string serverURL, ServerRequest serverRequest, IConnectionSettings connSettings)
        {
            return PrepareHttpRequest(serverURL, serverRequest, connSettings, null);
        }

        public static HttpWebRequest PrepareHttpRequest(string serverURL, PLSRequest plsRequest,
            Dictionary<string, string> headerValueDict = null)
        {
            HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(serverURL);
            httpRequest.ServicePoint.Expect100Continue = false;

            if (headerValueDict != null)
            {
                foreach (var kvPair in headerValueDict)
                    httpRequest.Headers.Add(kvPair.Key, kvPair.Value);
            }

            if (plsRequest != null)
            {
                httpRequest.Headers.Add(HttpHeaderRequestType, plsRequest.RequestType.ToString());

                string xmlDataString = plsRequest.GetAsString();

                // pass it to the request object
                if (!String.IsNullOrEmpty(xmlDataString))
                {
                    // convert the string into a bytearray      
                    byte[] data = Encoding.UTF8.GetBytes(xmlDataString);

                    // set up the request object
                    httpRequest.ContentType = "application/x-www-form-urlencoded";
                    httpRequest.Method = "POST";
                    httpRequest.ContentLength = data.Length;

                    // pass the data to the request
                    Stream requestStream = httpRequest.GetRequestStream();
                    requestStream.Write(data, 0, data.Length);
                    requestStream.Close();
                }
            }

            return httpRequest;
        }
    }
}
