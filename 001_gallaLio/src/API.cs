/*
 * Fetches XML product descriptions from a server whose base address comes from the GALLALIO_SERVER
 * environment variable, and downloads files into per-version install folders. getProduct and
 * getInstaller only put a route before the product name and pass it to doRequest. doRequest
 * returns null instead of throwing on network or parse errors. downloadFile writes into
 * Helpers.installDir\folder\version\. Its blocking form reports success, while its async form only
 * logs progress and completion through the shared lastPercentage field.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Xml;
using System.Net;

namespace gallaLio
{
    public static class API
    {
        /* API */
        private static string baseURI = Environment.GetEnvironmentVariable("GALLALIO_SERVER") ?? "http://updates.example/downloads/xml/";
        /// <summary>
        /// Last logged percentage; one value is shared by every asynchronous download.
        /// </summary>
        private static int lastPercentage = 0;

        /// <summary>
        /// Returns the parsed document, or null when the request, the response or the parsing
        /// fails; each failure is only logged.
        /// </summary>
        static XmlDocument doRequest(string url)
        {
            XmlDocument xmlDoc = null;
            // Sets the process-wide default cache policy for all HTTP requests, not just this one.
            System.Net.Cache.HttpRequestCachePolicy httpPolicy = new System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.Default);
            HttpWebRequest.DefaultCachePolicy = httpPolicy;

            WebRequest Req = HttpWebRequest.Create(baseURI + url);
            Req.Credentials = CredentialCache.DefaultCredentials;
            // Timeout is in milliseconds.
            Req.Timeout = 10000; // 10 sec

            //Caching disabled!!
            System.Net.Cache.HttpRequestCachePolicy noCachePolicy = new System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.NoCacheNoStore);
            // The per-request policy overrides the default set above, so this response is neither
            // read from nor stored in a cache.
            Req.CachePolicy = noCachePolicy;


            WebResponse Resp = null;

            try
            {
                Resp = Req.GetResponse();
                XmlDocument doc = new System.Xml.XmlDocument();
                // A null resolver stops the parser from fetching external DTDs or entities named
                // in the response.
                doc.XmlResolver = null;
                doc.LoadXml(getResponse(Resp));
                xmlDoc = doc;
            }
            catch (XmlException xe)
            {
                if (xe != null) Debug.Out("API XMLException: " + xe.Message + ':' + Environment.NewLine + xmlDoc);
            }
            catch (WebException ex)
            {
                Debug.Out("API WebException: " + ex.Message);
                // An error status such as 404 can still carry a body; it is read, logged and, in
                // debug mode, shown in a dialog.
                if (ex.Response != null)
                    using (System.IO.Stream responseStream = ex.Response.GetResponseStream())
                        using (System.IO.StreamReader reader = new System.IO.StreamReader(responseStream))
                        {
                            String errorText = ex.Message + Environment.NewLine + reader.ReadToEnd();
                            Debug.Out(errorText);
                            if (Debug.Enabled) System.Windows.Forms.MessageBox.Show(errorText);
                        }
            }
            catch (System.Exception e)
            {
                Debug.Out("API Exception" + e.ToString());
            }
            // Runs after any catch branch, so the response is closed whether or not parsing
            // succeeded.
            if (Resp != null) Resp.Close();

            return xmlDoc;
        }

        public static XmlDocument getProduct(string productName)
        {
            return doRequest("latest/" + productName);
        }

        public static XmlDocument getInstaller(string productName)
        {
            return doRequest("installer/" + productName);
        }

        /* !API */

        /* Downloader */

        public static bool downloadFile(string url, string folderName, string version)
        {
            return downloadFile(url, folderName, version, false);
        }

        /// <summary>
        /// The target is installDir + folderName\version\ + last URL segment. For example, url
        /// .../pkg.zip with folder A and version 1.2 gives ...\A\1.2\pkg.zip, the same path
        /// Helpers.install later extracts.
        /// </summary>
        public static bool downloadFile(string url, string folderName, string version, bool async)
        {
            // Get install path

            String versionFolderPath = Helpers.installDir + folderName + "\\" + version + "\\";

            // Create version folder if needed
            if (!Directory.Exists(versionFolderPath)) Directory.CreateDirectory(versionFolderPath);

            System.Net.WebClient client = new System.Net.WebClient();
            client.DownloadFileCompleted += new AsyncCompletedEventHandler(Completed);

            // The async branch returns false before the file exists, so callers that extract
            // afterwards must use the blocking form.
            if (async)
            {
                client.DownloadProgressChanged += new DownloadProgressChangedEventHandler(ProgressChanged);

                client.DownloadFileAsync(new Uri(url), versionFolderPath + Path.GetFileName(url));
                return false;
            }
            else
            {
                // Blocks until done; a failed download throws out of this method rather than
                // returning false.
                client.DownloadFile(new Uri(url), versionFolderPath + Path.GetFileName(url));
                Debug.Out(Path.GetFileName(url) + " successfully downloaded.");

                return true;
            }
        }

        private static void Completed(object sender, AsyncCompletedEventArgs e)
        {
            if (e.Error != null || e.Cancelled) Debug.Out("File download failed: " + (e.Cancelled ? "cancelled" : e.Error.Message));
            else Debug.Out("File downloaded");
        }

        private static void ProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            // Logs only when the value changes, because the event can fire repeatedly with the
            // same percentage.
            if (lastPercentage != e.ProgressPercentage)
            {
                lastPercentage = e.ProgressPercentage;
                Debug.Out("Downloading " + e.ProgressPercentage + "%");
            }
        }

        private static String getResponse(WebResponse response)
        {
            System.IO.Stream strResponse = response.GetResponseStream();
            System.IO.StreamReader strRead = new System.IO.StreamReader(strResponse);
            String strResult = strRead.ReadToEnd();
            // Closing the reader also closes the underlying response stream.
            strRead.Close();
            return strResult;
        }

        /* !Downloader */
    }
}
