/*
 * Talks to one device over its REST interface: an instance holds the address, the credentials and
 * the mode. Every request method first calls CheckConnection, which in HTTPS mode logs in with the
 * stored user and password and keeps the returned admin authorization header on a shared
 * HttpClient for about 26 minutes. Requests then block on the HttpClient task for RestTimeOut
 * milliseconds and turn the reply into a RestDeviceResult holding the status code and a parsed
 * JSON or binary body. A process-wide certificate callback pins the first certificate hash seen
 * per trusted host and port. Identify requests can repeat through a one-shot timer that rearms on
 * each tick.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.WebSockets;
using System.Threading.Tasks;
using System.Threading;
using Common;
using System.Net;
using System.Net.Http;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.IO;

namespace DravaZa
{
    /// <summary>
    /// Apart from the static certificate tables, state lives in plain instance fields that are read
    /// and written without locks, and the identify timer calls back into the same instance from a
    /// thread-pool thread.
    /// </summary>
    public class RestDeviceAdapter
    {
        /// <summary>
        /// Selects how requests are sent; only Http leads to network traffic in the methods of this
        /// class.
        /// </summary>
        public enum TypeConnectionMode
        {
            /// <summary>
            /// Default value of the field, kept by the parameterless constructor and set again by
            /// Close; in this mode every request method returns an Error result or false without
            /// contacting the device.
            /// </summary>
            Nothing,
            Http,
            /// <summary>
            /// Request methods answer Error in this mode and CheckConnection returns false, while
            /// IsConnected reports true.
            /// </summary>
            Cloud
        }

        public const string conCompression_None = "none";
        public const string conCompression_ZLib = "zlib";
        public const string conCompression_GZip = "gzip";

        private string deviceUserName = string.Empty;
        private string devicePassword = string.Empty;
        private string ipAddress = string.Empty;
        private string deviceAuthHeader = string.Empty;
        private DateTime deviceAuthHeaderDateTime = DateTime.MinValue;
        /// <summary>
        /// Value of the Authorization header from the last admin login or from the constructor; an
        /// empty string means a login is needed, and IsConnected uses it as its connection test.
        /// </summary>
        private string authHeader = string.Empty;
        /// <summary>
        /// Time at which authHeader was set; CheckConnection compares it with the current time to
        /// decide on a fresh login.
        /// </summary>
        private DateTime authHeaderDateTime = DateTime.MinValue;
        private TypeConnectionMode connectionMode = TypeConnectionMode.Nothing;
        /// <summary>
        /// URL scheme for every request except the login, which always uses https; the IP-only
        /// constructor switches this to http.
        /// </summary>
        private string http = "https";

        /// <summary>
        /// One parser shared by every request on this instance; the login path clears it before
        /// parsing, while the request methods reuse it as it is.
        /// </summary>
        private JsonConverter jsonConverter = new JsonConverter();

        /// <summary>
        /// Created lazily by CheckConnection or eagerly by the IP-only constructor; its default
        /// headers carry the user agent and, after a login, the Authorization value for all later
        /// requests.
        /// </summary>
        private HttpClient httpClient = null;
        /// <summary>
        /// Token source of the request in flight, so that CancelRequest can abort it; each blocking
        /// method creates it before sending and sets it back to null once its wait ends.
        /// </summary>
        private CancellationTokenSource httpCancellationTokenSource = null;
        /// <summary>
        /// Set only by the IP-only constructor; makes CheckConnection skip the login and succeed as
        /// soon as an IP address is present.
        /// </summary>
        private bool flagNoAuthHeader = false;

        /// <summary>
        /// Static, so shared by every adapter in the process; holds each device address passed to
        /// TrustDeviceCertificate, compared without regard to case.
        /// </summary>
        private static readonly HashSet<string> trustedDeviceHosts = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Maps a request authority (the host, plus the port when it is not the default) to the
        /// first certificate hash seen for it; later connections to that authority must show the
        /// same hash.
        /// </summary>
        private static readonly Dictionary<string, string> pinnedDeviceCertificates = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Keeps the validation callback from being added more than once, since the callback on
        /// ServicePointManager is global to the process.
        /// </summary>
        private static bool certificateCallbackRegistered = false;

        /// <summary>
        /// Milliseconds each blocking request waits for its reply; multipart uploads use their own
        /// fixed 60000 instead.
        /// </summary>
        private int restTimeOut = 10000;
        public int RestTimeOut
        {
            get { return restTimeOut; }
            set
            {
                // Values outside 1000..30000 are ignored without error: setting 500 or 60000
                // leaves the previous value in place, 10000 by default.
                if (value >= 1000 && value <= 30000)
                {
                    restTimeOut = value;
                }
            }
        }

        public delegate void DeviceFunctionProgressHandler(bool parRunning, string parText);

        public TypeConnectionMode ConnectionMode
        {
            get { return connectionMode; }
        }

        public string IpAddress
        {
            get { return ipAddress; }
        }
        /// <summary>
        /// One-shot timer that re-sends identify-start after 7 seconds; it is replaced on every
        /// DeviceIdentifyStart and cleared by DeviceIdentifyStop.
        /// </summary>
        private Timer deviceIdentifyTimer = null;

        private DeviceFunctionProgressHandler dlgDeviceSearchProgress = null;
        private Timer deviceSearchTimer = null;
        private bool deviceSearchRunning = false;

        private DeviceFunctionProgressHandler dlgUploadProgress = null;
        private Timer uploadTimer = null;
        private bool uploadRunning = false;

        // Only HTTPS
        public RestDeviceAdapter()
        {
        }

        /// <summary>
        /// Builds an HTTPS adapter that can log in with the given credentials; a non-empty
        /// parAuthHeader is reused until it ages out, so the first request may skip the login.
        /// </summary>
        public RestDeviceAdapter(string parUserName, string parPassword, string parIpAddress, string parAuthHeader)
        {
            ipAddress = parIpAddress;
            authHeader = parAuthHeader;
            deviceUserName = parUserName;
            devicePassword = parPassword;
            // Stamping the supplied header with the current time makes CheckConnection treat it as
            // fresh for up to 26 minutes; with an empty header the stamp does not matter, because
            // a login is forced anyway.
            authHeaderDateTime = DateTime.Now;
            connectionMode = TypeConnectionMode.Http;
        }

        public RestDeviceAdapter(string parIpAddress)
        {
            ipAddress = parIpAddress;
            http = "http";
            flagNoAuthHeader = true;
            connectionMode = TypeConnectionMode.Http;
            if (httpClient == null)
            {
                // The client gets no Authorization header here, and CheckConnection returns early
                // for this mode without ever adding one.
                httpClient = new HttpClient();
                httpClient.DefaultRequestHeaders.Add("user-agent", "PC-Tool");
                TrustDeviceCertificate();
            }
        }

        public void Dispose()
        {
        }

        // The device uses its own certificate; it is accepted for the device host only, and only the
        // certificate that the host showed first
        private void TrustDeviceCertificate()
        {
            // Locks the static host set so that adapters on different threads add hosts and
            // register the callback one at a time; ValidateDeviceCertificate takes the same lock.
            lock (trustedDeviceHosts)
            {
                // An empty address is not added, so an adapter without an address puts no host on
                // the trusted list.
                if (!string.IsNullOrEmpty(ipAddress))
                    trustedDeviceHosts.Add(ipAddress);
                if (!certificateCallbackRegistered)
                {
                    // HttpWebRequest-based connections consult this global callback, and it stays
                    // registered for the life of the process.
                    ServicePointManager.ServerCertificateValidationCallback += ValidateDeviceCertificate;
                    certificateCallbackRegistered = true;
                }
            }
        }

        /// <summary>
        /// Decides for every TLS connection in the process whose certificate fails normal
        /// validation. For example, the first connection to a trusted host stores its certificate
        /// hash under that authority and is accepted; a later connection there that shows a
        /// different certificate compares unequal and is rejected.
        /// </summary>
        private static bool ValidateDeviceCertificate(object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            // Certificates that pass the normal chain and name checks are accepted for any host,
            // without touching the pin table.
            if (sslPolicyErrors == SslPolicyErrors.None) return true;
            HttpWebRequest request = sender as HttpWebRequest;
            // Only senders that are HttpWebRequest objects with a URI can be matched to a trusted
            // host; any other sender with a policy error is refused.
            if (request == null || request.RequestUri == null) return false;
            lock (trustedDeviceHosts)
            {
                // The host may have been registered with or without a port, so both the bare host
                // and the host:port form are checked.
                if (!trustedDeviceHosts.Contains(request.RequestUri.Host) && !trustedDeviceHosts.Contains(request.RequestUri.Authority)) return false;
                string certHash = cert.GetCertHashString();
                // The first sighting pins the hash; because the pin is keyed by authority, the
                // same host on two ports keeps two independent pins.
                if (!pinnedDeviceCertificates.ContainsKey(request.RequestUri.Authority)) pinnedDeviceCertificates[request.RequestUri.Authority] = certHash;
                return pinnedDeviceCertificates[request.RequestUri.Authority] == certHash;
            }
        }

        /// <summary>
        /// Escapes backslashes before quotes so that the backslashes added for quotes are not
        /// doubled again: pa"ss\ becomes pa\"ss\\. Null becomes an empty string, so a missing
        /// credential is sent as "".
        /// </summary>
        private static string EscapeJsonString(string parText)
        {
            if (parText == null) return string.Empty;
            return parText.Replace("\\", "\\\\").Replace("\"", "\\\"");
        }

        /// <summary>
        /// Reports stored state only and sends nothing: in Http mode it is true once an
        /// authorization header is held, even if that header has aged past the relogin limit; Cloud
        /// is always true and Nothing is false.
        /// </summary>
        public bool IsConnected()
        {
            switch (connectionMode)
            {
                case TypeConnectionMode.Http:
                    if (!string.IsNullOrEmpty(authHeader)) return true;
                    break;

                case TypeConnectionMode.Cloud:
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Fails fast when the adapter is in a different mode; otherwise it runs the full check,
        /// which may log in.
        /// </summary>
        public bool CheckConnection(TypeConnectionMode parConnectionMode)
        {
            if (connectionMode != parConnectionMode) return false;
            return CheckConnection();
        }


        /// <summary>
        /// Called at the start of every request. In Http mode with credentials it creates the
        /// HttpClient if needed, reuses the stored authorization header while it is younger than
        /// the relogin limit, and otherwise logs in synchronously; it returns true only when
        /// requests can go ahead with a valid header.
        /// </summary>
        public bool CheckConnection()
        {
            if (connectionMode == TypeConnectionMode.Cloud)
            {
                return false;
            }
            else
            {
                if (connectionMode != TypeConnectionMode.Http)  
                    return false;

                // No-login adapters succeed on an address alone, and no request is sent here.
                if (flagNoAuthHeader)
                {
                    if (string.IsNullOrEmpty(ipAddress))
                        return false;
                    else
                        return true;
                }

                // The address, the user name and the password must all be non-empty, even when a
                // header is already stored.
                if (string.IsNullOrEmpty(ipAddress) || string.IsNullOrEmpty(deviceUserName) || string.IsNullOrEmpty(devicePassword))
                    return false;
                // flagNew records that the client was just created, so its default headers still
                // have to be filled in on the paths below.
                bool flagNew = false;
                if (httpClient == null)
                {
                    httpClient = new HttpClient();
                    flagNew = true;
                }
                bool flagLogin = false;
                if (string.IsNullOrEmpty(authHeader))
                {
                    flagLogin = true;
                }
                else
                {
                    // A login is forced when the age is at least 26 whole minutes or includes any
                    // hours or days: 25 min 59 s keeps the header, while 26 min or 1 h 3 min
                    // forces a login. A negative age, as after the clock is set back, has no
                    // positive component and keeps the header.
                    TimeSpan zeitDifferenz = DateTime.Now.Subtract(authHeaderDateTime);
                    // After 25 minutes Login again
                    if (zeitDifferenz.Days > 0 || zeitDifferenz.Hours > 0 || zeitDifferenz.Minutes > 25)
                    {
                        flagLogin = true;
                    }
                    else
                    {
                        // A new client with a still-valid header, such as one passed to the
                        // constructor, gets the Authorization header here, since no login will add
                        // it.
                        if (flagNew)
                        {
                            httpClient.DefaultRequestHeaders.Add("user-agent", "PC-Tool");
                            httpClient.DefaultRequestHeaders.Add("Authorization", authHeader);
                            TrustDeviceCertificate();
                        }
                        return true;
                    }
                }

                // A new client that is about to log in needs only the user agent; the
                // Authorization header is added after a successful login.
                if (flagNew)
                {
                    httpClient.DefaultRequestHeaders.Add("user-agent", "PC-Tool");
                    TrustDeviceCertificate();
                }

                if (flagLogin)
                {
                    // The escaped credentials go into a hand-built JSON object with username and
                    // password properties.
                    HttpContent content = new StringContent("{\"username\": \"" + EscapeJsonString(deviceUserName) + "\", \"password\": \"" + EscapeJsonString(devicePassword) + "\"}", Encoding.UTF8, "application/json");

                    // Adds the user agent when the client already existed but never got one.
                    if (httpClient.DefaultRequestHeaders.UserAgent.Count == 0) httpClient.DefaultRequestHeaders.Add("user-agent", "PC-Tool");
                    HttpResponseMessage response = null;
                    try
                    {
                        // Publishing the token source lets CancelRequest abort the login from
                        // another thread while this thread waits.
                        httpCancellationTokenSource = new CancellationTokenSource();
                        Task<HttpResponseMessage> task = httpClient.PostAsync("https://" + ipAddress + "/auth/login", content, httpCancellationTokenSource.Token);
                        // Waits at most restTimeOut; on a timeout the request is cancelled and the
                        // login fails without changing the stored header.
                        if (!task.Wait(restTimeOut))
                        {
                            httpCancellationTokenSource.Cancel();
                            return false;
                        }
                        response = task.Result;
                        httpCancellationTokenSource = null;
                    }
                    catch
                    {
                        // Any exception from sending or waiting, including a faulted or cancelled
                        // task, counts as a failed login.
                        return false;
                    }

                    // The body is looked at only when the reason phrase is exactly "OK"; any other
                    // reply ends at return false.
                    if (response.ReasonPhrase == "OK")
                    {
                        string strBody = response.Content.ReadAsStringAsync().Result;
                        if (jsonConverter == null)
                        {
                            jsonConverter = new JsonConverter();
                        }
                        else
                        {
                            // Clears whatever the shared parser still holds from earlier requests
                            // before it parses the login reply.
                            jsonConverter.Clear();
                        }
                        JsonItem jItem = jsonConverter.Parse(ref strBody);
                        if (jItem != null)
                        {
                            bool flagAdmin = false;
                            // The login is accepted only when GetPropertySubJson finds user, then
                            // roles inside it, then admin inside that; a user without that role
                            // gets false and no header.
                            JsonItem jUser = jItem.GetPropertySubJson("user");
                            if (jUser != null)
                            {
                                JsonItem jRoles = jUser.GetPropertySubJson("roles");
                                if (jRoles != null)
                                {
                                    if (jRoles.GetPropertySubJson("admin") != null) flagAdmin = true;
                                }
                            }
                            if (flagAdmin)
                            {
                                // The new header comes from the authHeader property of the reply
                                // and replaces the stored one, along with its timestamp.
                                authHeader = jItem.GetPropertyString("authHeader");
                                authHeaderDateTime = DateTime.Now;
                                // Removing the old value before adding keeps a single
                                // Authorization value, since Add on the default headers appends to
                                // an existing entry.
                                if (httpClient.DefaultRequestHeaders.Contains("Authorization"))
                                    httpClient.DefaultRequestHeaders.Remove("Authorization");
                                httpClient.DefaultRequestHeaders.Add("Authorization", authHeader);
                                return true;
                            }
                        }
                    }
                    // Reached for a non-OK reply, an unparsable body or a missing admin role; the
                    // previous header, if any, stays stored.
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Forces the next CheckConnection to log in again by clearing the header and its
        /// timestamp; the Authorization value already on the HttpClient stays until a successful
        /// login replaces it.
        /// </summary>
        public void Invalidate()
        {
            authHeader = string.Empty;
            authHeaderDateTime = DateTime.MinValue;
        }

        /// <summary>
        /// Only switches the mode to Nothing, so later requests return Error; the client, the
        /// credentials and the timers are kept, and no method of this class sets the mode back.
        /// </summary>
        public void Close()
        {
            connectionMode = TypeConnectionMode.Nothing;
        }

        /// <summary>
        /// Returns true when a blocking request was in flight and its token was cancelled; between
        /// requests the field is null and the result is false. An exception from Cancel is
        /// swallowed and also yields false.
        /// </summary>
        public bool CancelRequest()
        {
            try
            {
                if (httpCancellationTokenSource != null)
                {
                    httpCancellationTokenSource.Cancel();
                    return true;
                }
            }
            catch
            {
            }
            return false;
        }

        // DEVICE METHODS
        public RestDeviceResult DeviceIdentifyStart(RestDeviceResultHandler parDlgRestDeviceResult, bool parAutoRepeat)
        {
            // Disposing any previous timer first keeps at most one repeat cycle per adapter.
            if (deviceIdentifyTimer != null)
            {
                deviceIdentifyTimer.Dispose();
                deviceIdentifyTimer = null;
            }

            if (parAutoRepeat)
            {
                // A period of Timeout.Infinite makes the timer fire once after 7000 ms. Its
                // callback calls this method again with parAutoRepeat true, which arms a new
                // timer, so identify-start is re-sent about every 7 seconds until
                // DeviceIdentifyStop.
                deviceIdentifyTimer = new Timer(DlgDeviceIdentifyTimerAction, null, 7000, Timeout.Infinite);
            }
            return DoCallRestPut("/api/bmsapi/application-controller/identify-start", null, conCompression_GZip, parDlgRestDeviceResult);
        }

        /// <summary>
        /// Disposes the repeat timer before sending identify-stop; errors from disposal are
        /// ignored, so the stop request is still attempted.
        /// </summary>
        public RestDeviceResult DeviceIdentifyStop(RestDeviceResultHandler parDlgRestDeviceResult)
        {
            try
            {
                if (deviceIdentifyTimer != null)
                {
                    deviceIdentifyTimer.Dispose();
                    deviceIdentifyTimer = null;
                }
            }
            catch
            {
            }
            return DoCallRestPut("/api/bmsapi/application-controller/identify-stop", null, conCompression_GZip, parDlgRestDeviceResult);
        }

        /// <summary>
        /// Timer callback on a thread-pool thread: it disposes the timer that fired, then restarts
        /// the cycle with no result handler. The catch keeps any exception from escaping the timer
        /// thread, where it would end the process.
        /// </summary>
        public void DlgDeviceIdentifyTimerAction(Object state)
        {
            try
            {
                if (deviceIdentifyTimer != null)
                {
                    deviceIdentifyTimer.Dispose();
                    deviceIdentifyTimer = null;
                }
                DeviceIdentifyStart(null, true);
            }
            catch
            {
            }
        }

        public RestDeviceResult DeviceGetDeviceInfo(RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestGet("/api/bmsapi/application-controller/info", conCompression_GZip, parDlgRestDeviceResult);
        }

        public RestDeviceResult DeviceGetSystemInfo(RestDeviceResultHandler parDlgRestDeviceResult)
        {
            // Passes "5000" as the port argument, unlike the application-controller calls, which
            // use the default "27020".
            return DoCallRestGet("/api/v1/management/system-Info", "5000", conCompression_GZip, parDlgRestDeviceResult);
        }

        public RestDeviceResult DeviceGetCurrentConfiguration(RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestGet("/api/bmsapi/application-controller/state", conCompression_GZip, parDlgRestDeviceResult);
        }

        /// <summary>
        /// Sets the device clock to this computer's time: it sends a PATCH with a generalSettings
        /// object holding the UTC time, manual assignment and NTP sync off. It returns true only
        /// for an Ok result with HTTP status 200.
        /// </summary>
        public bool SynchronizeSystemTime()
        {
            bool returnValue = false;

            // Converting local time to UTC keeps the text independent of this computer's time
            // zone.
            DateTime utcc = DateTime.Now;
            utcc = utcc.ToUniversalTime();
            // The quoted literals fix the separators whatever the culture: a four-digit year,
            // month and day joined by hyphens, a space, 24-hour time with colons, and the suffix "
            // UTC".
            string utc = utcc.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss' UTC'");

            JsonItem jGeneralSettings = new JsonItem();
            jGeneralSettings.BuildAddProperty("dateTime", utc);
            jGeneralSettings.BuildAddProperty("dateTimeAssignment", "manual");
            jGeneralSettings.BuildAddProperty("dateTimeIsSynchronizedToNtp", false);
            JsonItem jTrans = new JsonItem();
            jTrans.BuildAddProperty("generalSettings", jGeneralSettings);
            if (!jTrans.IsEmpty())
            {
                RestDeviceResult drr = DoCallRestPatch("/api/v1/management/system-settings", "5000", jTrans, conCompression_GZip, null);
                // Any non-Ok result, including a failed login, leaves false, and so does an Ok
                // result whose status is not 200.
                switch (drr.result)
                {
                    case RestDeviceResult.TypeResult.Ok:
                        if (drr.httpStatusCode == 200)
                            returnValue = true;
                        break;
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Convenience overload that passes the port argument "27020" and no tag.
        /// </summary>
        public RestDeviceResult DoCallRestGet(string parUrl, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestGet(parUrl, "27020", parWampCompression, parDlgRestDeviceResult, null);
        }

        public RestDeviceResult DoCallRestGet(string parUrl, string parPort, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestGet(parUrl, parPort, parWampCompression, parDlgRestDeviceResult, null);
        }

        /// <summary>
        /// Full GET: it logs in if needed, sends the request, waits up to restTimeOut and converts
        /// a completed reply. It returns Error for other modes, a failed connection check, a
        /// timeout or any exception. A completed reply gives Ok even for 4xx or 5xx, so callers
        /// must inspect httpStatusCode.
        /// </summary>
        public RestDeviceResult DoCallRestGet(string parUrl, string parPort, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult, object parTag)
        {
            try
            {
                Task<HttpResponseMessage> task;
                switch (connectionMode)
                {
                    case TypeConnectionMode.Http:
                        if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                        task = httpClient.GetAsync(http + "://" + ipAddress + parUrl);
                        // The GET has no cancellation token, so on a timeout the wait just returns
                        // while the request keeps running; the status check below then yields
                        // Error.
                        task.Wait(restTimeOut);
                        if (task.Status == TaskStatus.RanToCompletion)
                        {
                            if (task.Result is HttpResponseMessage message)
                            {
                                RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                                func.tag = parTag;
                                func.httpStatusCode = (int)message.StatusCode;
                                // The body is read only for the reason phrase "OK" with a declared
                                // content type; other replies return Ok with their status code and
                                // typeBody Nothing, as do unknown media types.
                                if (message.ReasonPhrase == "OK" && message.Content.Headers.ContentType != null)
                                {
                                    // Binary downloads keep the raw bytes and are marked as
                                    // TypeBody.File.
                                    if (message.Content.Headers.ContentType.MediaType == "application/octet-stream")
                                    {
                                        func.bodyAsBinary = message.Content.ReadAsByteArrayAsync().Result;
                                        if (func.bodyAsBinary != null)
                                        {
                                            func.typeBody = RestDeviceResult.TypeBody.File;
                                            // Quotes around the Content-Disposition file name are
                                            // stripped, so a quoted fw.bin becomes fw.bin; without
                                            // that header the name stays null.
                                            func.fileName = message.Content.Headers.ContentDisposition?.FileName?.Replace("\"", "");
                                        }
                                    }
                                    else if (message.Content.Headers.ContentType.MediaType == "application/json")
                                    {
                                        // JSON bodies go through the shared parser; if parsing
                                        // yields null, the result is still Ok but with typeBody
                                        // Nothing.
                                        string strBody = message.Content.ReadAsStringAsync().Result;
                                        func.bodyAsJsonItem = jsonConverter.Parse(ref strBody);
                                        if (func.bodyAsJsonItem != null)
                                        {
                                            func.typeBody = RestDeviceResult.TypeBody.Json;
                                        }
                                    }
                                }
                                return func;
                            }
                        }
                        break;
                    case TypeConnectionMode.Cloud:
                        return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                }
            }
            catch
            {
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        public RestDeviceResult DoCallRestPut(string parUrl, JsonItem parJsonItem, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestPut(parUrl, "27020", parJsonItem, parWampCompression, parDlgRestDeviceResult, null);
        }

        public RestDeviceResult DoCallRestPut(string parUrl, string parPort, JsonItem parJsonItem, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestPut(parUrl, parPort, parJsonItem, parWampCompression, parDlgRestDeviceResult, null);
        }

        /// <summary>
        /// Full PUT with an optional JSON body, which is an empty string when parJsonItem is null.
        /// Unlike GET it carries the shared cancellation token, so a timeout or CancelRequest
        /// aborts the request, and the result is Error unless the task completed.
        /// </summary>
        public RestDeviceResult DoCallRestPut(string parUrl, string parPort, JsonItem parJsonItem, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult, object parTag)
        {
            try
            {
                switch (connectionMode)
                {
                    case TypeConnectionMode.Http:
                        if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                        string strBody = string.Empty;
                        if (parJsonItem != null)
                        {
                            strBody = parJsonItem.ToJsonString();
                        }
                        HttpContent content = new StringContent(strBody, Encoding.UTF8, "application/json");

                        httpCancellationTokenSource = new CancellationTokenSource();
                        Task<HttpResponseMessage> task = httpClient.PutAsync(http + "://" + ipAddress + parUrl, content, httpCancellationTokenSource.Token);
                        // After a timeout, Cancel is requested; unless the reply arrived in the
                        // meantime, the task is not RanToCompletion and Error is returned.
                        if (!task.Wait(restTimeOut)) httpCancellationTokenSource.Cancel();
                        httpCancellationTokenSource = null;
                        if (task.Status == TaskStatus.RanToCompletion)
                        {
                            if (task.Result is HttpResponseMessage message)
                            {
                                RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                                func.tag = parTag;
                                func.httpStatusCode = (int)message.StatusCode;
                                // As with GET, a completed reply gives Ok with its status code,
                                // and the body is parsed as JSON only for the reason phrase "OK",
                                // whatever its content type.
                                if (message.ReasonPhrase == "OK")
                                {
                                    string strInBody = message.Content.ReadAsStringAsync().Result;
                                    func.bodyAsJsonItem = jsonConverter.Parse(ref strInBody);
                                    if (func.bodyAsJsonItem != null)
                                    {
                                        func.typeBody = RestDeviceResult.TypeBody.Json;
                                    }
                                }
                                return func;
                            }
                        }
                        break;
                    case TypeConnectionMode.Cloud:
                        return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                }
            }
            catch
            {
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        public RestDeviceResult DoCallRestPost(string parUrl, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestPost(parUrl, "27020", null, conCompression_GZip, parDlgRestDeviceResult);
        }

        public RestDeviceResult DoCallRestPost(string parUrl, string parPort, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestPost(parUrl, parPort, null, conCompression_GZip, parDlgRestDeviceResult);
        }

        public RestDeviceResult DoCallRestPost(string parUrl, JsonItem parJsonItem, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestPost(parUrl, "27020", parJsonItem, conCompression_GZip, parDlgRestDeviceResult);
        }

        /// <summary>
        /// Full POST, shaped like the PUT variant but with no try block, so an exception thrown
        /// while sending or reading the body reaches the caller, and no tag is stored. Any mode
        /// other than Http returns Error at once.
        /// </summary>
        public RestDeviceResult DoCallRestPost(string parUrl, string parPort, JsonItem parJsonItem, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            switch (connectionMode)
            {
                case TypeConnectionMode.Http:
                    if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                    string strBody = string.Empty;
                    if (parJsonItem != null)
                    {
                        strBody = parJsonItem.ToJsonString();
                    }
                    HttpContent content = new StringContent(strBody, Encoding.UTF8, "application/json");

                    httpCancellationTokenSource = new CancellationTokenSource();
                    Task<HttpResponseMessage> task = httpClient.PostAsync(http + "://" + ipAddress + parUrl, content, httpCancellationTokenSource.Token);
                    if (!task.Wait(restTimeOut)) httpCancellationTokenSource.Cancel();
                    httpCancellationTokenSource = null;
                    if (task.Status == TaskStatus.RanToCompletion)
                    {
                        if (task.Result is HttpResponseMessage message)
                        {
                            RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                            func.httpStatusCode = (int)message.StatusCode;
                            if (message.ReasonPhrase == "OK")
                            {
                                string theBody = message.Content.ReadAsStringAsync().Result;
                                func.bodyAsJsonItem = jsonConverter.Parse(ref theBody);
                                if (func.bodyAsJsonItem != null)
                                {
                                    func.typeBody = RestDeviceResult.TypeBody.Json;
                                }
                            }
                            return func;
                        }
                    }
                    break;

                default:
                    return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        /// <summary>
        /// Posts raw bytes with no content type set. Only a completed reply with the reason phrase
        /// "OK" becomes Ok; any other reply is Error, and its status code is not recorded, so
        /// httpStatusCode stays -1.
        /// </summary>
        public RestDeviceResult DoCallRestPostBinary(string parUrl, byte[] parBinary, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            switch (connectionMode)
            {
                case TypeConnectionMode.Http:
                    if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                    // A null parBinary makes the ByteArrayContent constructor throw, and with no
                    // try block the exception reaches the caller.
                    HttpContent content = new ByteArrayContent(parBinary);

                    httpCancellationTokenSource = new CancellationTokenSource();
                    Task<HttpResponseMessage> task = httpClient.PostAsync(http + "://" + ipAddress + parUrl, content, httpCancellationTokenSource.Token);
                    if (!task.Wait(restTimeOut)) httpCancellationTokenSource.Cancel();
                    httpCancellationTokenSource = null;
                    if (task.Status == TaskStatus.RanToCompletion)
                    {
                        if (task.Result is HttpResponseMessage message)
                        {
                            if (message.ReasonPhrase == "OK")
                            {
                                string strBody = message.Content.ReadAsStringAsync().Result;
                                RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                                func.bodyAsJsonItem = jsonConverter.Parse(ref strBody);
                                if (func.bodyAsJsonItem != null)
                                {
                                    func.typeBody = RestDeviceResult.TypeBody.Json;
                                }
                                return func;
                            }
                        }
                    }
                    break;
                default:
                    return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        /// <summary>
        /// Starts a POST with an empty JSON body and returns true as soon as it is sent off; the
        /// reply and any failure are never observed. False means only that the mode or the
        /// connection check failed.
        /// </summary>
        public bool DoCallRestPostNoResponse(string parUrl, string parPort)
        {
            switch (connectionMode)
            {
                case TypeConnectionMode.Http:
                    if (!CheckConnection()) return false;
                    HttpContent content = new StringContent(string.Empty, Encoding.UTF8, "application/json");

                    httpCancellationTokenSource = new CancellationTokenSource();
                    httpClient.PostAsync(http + "://" + ipAddress + parUrl, content, httpCancellationTokenSource.Token);
                    // The token source is dropped right away, so CancelRequest cannot reach this
                    // request.
                    httpCancellationTokenSource = null;
                    return true;

                default:
                    break;
            }

            return false;
        }

        /// <summary>
        /// Uploads a file as multipart form data in a single part named "update" with the given
        /// file name. Like the binary POST, it reports Ok only for the reason phrase "OK", and
        /// otherwise Error without a status code.
        /// </summary>
        public RestDeviceResult DoCallRestPostMultipartFormData(string parUrl, string parPort, byte[] parBinary, string parFileName, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            try
            {
                switch (connectionMode)
                {
                    case TypeConnectionMode.Http:
                        if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);

                        var form = new MultipartFormDataContent();
                        var content = new ByteArrayContent(parBinary);

                        content.Headers.ContentType = System.Net.Http.Headers.MediaTypeHeaderValue.Parse("application/octet-stream");
                        form.Add(content, "update", parFileName);

                        httpCancellationTokenSource = new CancellationTokenSource();
                        Task<HttpResponseMessage> task = httpClient.PostAsync(http + "://" + ipAddress + parUrl, form, httpCancellationTokenSource.Token);
                        // The fixed 60000 ms wait does not depend on RestTimeOut, whose setter
                        // caps at 30000.
                        if (!task.Wait(60000)) httpCancellationTokenSource.Cancel();
                        httpCancellationTokenSource = null;
                        if (task.Status == TaskStatus.RanToCompletion)
                        {
                            if (task.Result is HttpResponseMessage message)
                            {
                                if (message.ReasonPhrase == "OK")
                                {
                                    string strBody = message.Content.ReadAsStringAsync().Result;
                                    RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                                    func.bodyAsJsonItem = jsonConverter.Parse(ref strBody);
                                    if (func.bodyAsJsonItem != null)
                                    {
                                        func.typeBody = RestDeviceResult.TypeBody.Json;
                                    }
                                    return func;
                                }
                            }
                        }
                        break;

                    case TypeConnectionMode.Cloud:
                        return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                }
            }
            catch
            {
            }

            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        /// <summary>
        /// Full PATCH, used by SynchronizeSystemTime; it follows the same timeout, cancellation and
        /// result rules as PUT, but has no try block, so exceptions reach the caller.
        /// </summary>
        public RestDeviceResult DoCallRestPatch(string parUrl, string parPort, JsonItem parJsonItem, string parWampCompression, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            switch (connectionMode)
            {
                case TypeConnectionMode.Http:
                    if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                    string strBody = string.Empty;
                    if (parJsonItem != null)
                    {
                        strBody = parJsonItem.ToJsonString();
                    }
                    HttpContent content = new StringContent(strBody, Encoding.UTF8, "application/json");

                    httpCancellationTokenSource = new CancellationTokenSource();

                    // PATCH is sent through SendAsync with a request message built for the method
                    // name "PATCH".
                    HttpRequestMessage message = new HttpRequestMessage(new HttpMethod("PATCH"), http + "://" + ipAddress + parUrl);
                    message.Content = content;
                    var task = httpClient.SendAsync(message, httpCancellationTokenSource.Token);
                    if (!task.Wait(restTimeOut)) httpCancellationTokenSource.Cancel();
                    httpCancellationTokenSource = null;
                    if (task.Status == TaskStatus.RanToCompletion)
                    {
                        if (task.Result is HttpResponseMessage rMessage)
                        {
                            RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                            func.httpStatusCode = (int)rMessage.StatusCode;
                            if (rMessage.ReasonPhrase == "OK")
                            {
                                string strInBody = rMessage.Content.ReadAsStringAsync().Result;
                                func.bodyAsJsonItem = jsonConverter.Parse(ref strInBody);
                                if (func.bodyAsJsonItem != null)
                                {
                                    func.typeBody = RestDeviceResult.TypeBody.Json;
                                }
                            }
                            return func;
                        }
                    }
                    break;
                default:
                    return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        public RestDeviceResult DoCallRestDelete(string parUrl, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            return DoCallRestDelete(parUrl, "27020", parDlgRestDeviceResult);
        }

        /// <summary>
        /// Full DELETE without a body; it follows the same timeout, cancellation and result rules
        /// as PUT, with exceptions passed to the caller.
        /// </summary>
        public RestDeviceResult DoCallRestDelete(string parUrl, string parPort, RestDeviceResultHandler parDlgRestDeviceResult)
        {
            switch (connectionMode)
            {
                case TypeConnectionMode.Http:
                    if (!CheckConnection()) return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
                    httpCancellationTokenSource = new CancellationTokenSource();

                    Task<HttpResponseMessage> task = httpClient.DeleteAsync(http + "://" + ipAddress + parUrl, httpCancellationTokenSource.Token);
                    if (!task.Wait(restTimeOut)) httpCancellationTokenSource.Cancel();
                    httpCancellationTokenSource = null;
                    if (task.Status == TaskStatus.RanToCompletion)
                    {
                        if (task.Result is HttpResponseMessage message)
                        {
                            RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                            func.httpStatusCode = (int)message.StatusCode;
                            if (message.ReasonPhrase == "OK")
                            {
                                string strBody = message.Content.ReadAsStringAsync().Result;
                                func.bodyAsJsonItem = jsonConverter.Parse(ref strBody);
                                if (func.bodyAsJsonItem != null)
                                {
                                    func.typeBody = RestDeviceResult.TypeBody.Json;
                                }
                            }
                            return func;
                        }
                    }
                    break;
                default:
                    return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error);
        }

        /// <summary>
        /// Converts a task the caller already started, without waiting: a task that has not
        /// completed yet, failed or was cancelled gives Error, as does a reply whose phrase is not
        /// "OK". The Error result keeps parUrl, and no status code is recorded in either case.
        /// </summary>
        public RestDeviceResult DoGetJsonResponse(Task<HttpResponseMessage> parTask, string parUrl)
        {
            if (parTask.Status == TaskStatus.RanToCompletion)
            {
                if (parTask.Result is HttpResponseMessage message)
                {
                    if (message.ReasonPhrase == "OK")
                    {
                        string strBody = message.Content.ReadAsStringAsync().Result;
                        RestDeviceResult func = new RestDeviceResult(RestDeviceResult.TypeResult.Ok, parUrl);
                        func.bodyAsJsonItem = jsonConverter.Parse(ref strBody);
                        if (func.bodyAsJsonItem != null)
                        {
                            func.typeBody = RestDeviceResult.TypeBody.Json;
                        }
                        return func;
                    }
                }
            }
            return new RestDeviceResult(RestDeviceResult.TypeResult.Error, parUrl);
        }

        /// <summary>
        /// Debug dump of a result: a JSON body is rendered into a text builder through
        /// JsonItem.DebugOut. A binary body is written into C:\Temp under its download name, or as
        /// Wampfile.demo when the name is missing.
        /// </summary>
        public void DebugOut(RestDeviceResult parRestDeviceResult)
        {
            if (parRestDeviceResult != null)
            {
                if (parRestDeviceResult.result == RestDeviceResult.TypeResult.Ok)
                {
                    switch (parRestDeviceResult.typeBody)
                    {
                        case RestDeviceResult.TypeBody.Json:
                            if (parRestDeviceResult.bodyAsJsonItem != null)
                            {
                                StringBuilder sbText = new StringBuilder();
                                parRestDeviceResult.bodyAsJsonItem.DebugOut(0, sbText);
                            }
                            break;

                        case RestDeviceResult.TypeBody.File:
                            if (parRestDeviceResult.bodyAsBinary != null && parRestDeviceResult.bodyAsBinary.Length > 0)
                            {
                                // Try to save the body into a file
                                string fileFullName = "C:\\Temp\\Wampfile.demo";
                                if (!string.IsNullOrEmpty(parRestDeviceResult.fileName))
                                    fileFullName = "C:\\Temp\\" + parRestDeviceResult.fileName;
                                try
                                {
                                    // The resolved full path must still begin with C:\Temp\, so a
                                    // name like ..\x.bin, which resolves to C:\x.bin, is not
                                    // written.
                                    if (Path.GetFullPath(fileFullName).StartsWith("C:\\Temp\\", StringComparison.OrdinalIgnoreCase))
                                    {
                                        // File.Create replaces an existing file of the same name;
                                        // errors such as a missing C:\Temp folder are swallowed by
                                        // the catch.
                                        using (BinaryWriter writer = new BinaryWriter(System.IO.File.Create(fileFullName)))
                                        {
                                            writer.Write(parRestDeviceResult.bodyAsBinary);
                                        }
                                    }
                                }
                                catch
                                {
                                }
                            }
                            break;
                    }
                }
            }
        }
    }
}
