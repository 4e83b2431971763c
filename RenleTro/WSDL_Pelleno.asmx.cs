/*
 * Serves four JSON web methods that all take the same path: make sure the log folder exists,
 * resolve the caller's IPv4 address, create a per-request GUID, append a log line, call the
 * matching PellenoUtils method with the inputs plus the IP and GUID, then copy the returned
 * stream's text into the HTTP response. GetIpAddress and WriteRequestLog are the shared helpers.
 * The folder has to exist before WriteRequestLog runs, because that method only opens the file for
 * appending. A separate Encryption class turns strings into Base64 ciphertext and back, with a key
 * built from a password hash.
 */
using RenleTro_Lib;
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.Script.Services;
using System.Web.Services;

namespace RenleTro
{
    [WebService(Namespace = "http://www.w3.org/2001/XMLSchema")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WSDL_Pelleno : System.Web.Services.WebService
    {
        #region RequestClient 
        [WebMethod()]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public void RequestClient(string query, string oficina)
        {
            // Takes the drive root of the system directory, so C:\Windows\System32 gives C:\ and
            // logs go to C:\SierraDocs\WSDL_Pelleno\Logs. CreateDirectory does nothing if the
            // folder is already there.
            System.IO.Directory.CreateDirectory(System.IO.Path.GetPathRoot(Environment.SystemDirectory + System.IO.Path.DirectorySeparatorChar) + "SierraDocs\\WSDL_Pelleno\\Logs");

            string mIP;
            try
            {
                // Any exception while resolving the address leaves the IP as an empty string, so
                // the request is still served.
                mIP = GetIpAddress();
            }
            catch
            {
                mIP = string.Empty;
            }
            // A new GUID tags this request. It goes into both the log line and the library call,
            // so their records can be matched.
            string sGUID = Guid.NewGuid().ToString();
            WriteRequestLog(MethodBase.GetCurrentMethod().Name, query + " / " + oficina, mIP, sGUID);

            RenleTro_Lib.PellenoUtils oUtils = new RenleTro_Lib.PellenoUtils();

            // The library result is cast to Stream and read to the end as text. The reader and the
            // stream are closed before the response is written.
            System.IO.Stream streamResponse = (System.IO.Stream)oUtils.SeekClient(query, oficina, mIP, sGUID);
            System.IO.StreamReader readerResponse = new System.IO.StreamReader(streamResponse);
            string sResponse = readerResponse.ReadToEnd();
            readerResponse.Close();
            streamResponse.Close();

            // The method returns void and writes the JSON text itself, so the client gets the
            // library's JSON unchanged rather than a serialized wrapper.
            HttpContext.Current.Response.ContentType = "application/json;charset=utf-8";

            HttpContext.Current.Response.Write(sResponse);
        }
        #endregion

        #region InsertHojaServicio
        [WebMethod()]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public void InsertHojaServicio(string tipoHojaServicio, string folioTicket, string fecha, string cliente, string asesor, string servicio, string horas, string trabajo, string importe, string nombreSolicitante, string sistema)
        {
            System.IO.Directory.CreateDirectory(System.IO.Path.GetPathRoot(Environment.SystemDirectory + System.IO.Path.DirectorySeparatorChar) + "SierraDocs\\WSDL_Pelleno\\Logs");

            string mIP;
            try
            {
                mIP = GetIpAddress();
            }
            catch
            {
                mIP = string.Empty;
            }
            string sGUID = Guid.NewGuid().ToString();
            // All eleven inputs are logged in parameter order, joined with " / ".
            WriteRequestLog(MethodBase.GetCurrentMethod().Name, tipoHojaServicio + " / " + folioTicket + " / " + fecha + " / " + cliente + " / " + asesor + " / " + servicio + " / " + horas + " / " + trabajo + " / " + importe + " / " + nombreSolicitante + " / " + sistema, mIP, sGUID);

            RenleTro_Lib.PellenoUtils oUtils = new RenleTro_Lib.PellenoUtils();

            System.IO.Stream streamResponse = (System.IO.Stream)oUtils.TicketToHS(tipoHojaServicio, folioTicket, fecha, cliente, asesor, servicio, horas, trabajo, importe, nombreSolicitante, sistema, mIP, sGUID);
            System.IO.StreamReader readerResponse = new System.IO.StreamReader(streamResponse);
            string sResponse = readerResponse.ReadToEnd();
            readerResponse.Close();
            streamResponse.Close();

            HttpContext.Current.Response.ContentType = "application/json;charset=utf-8";

            HttpContext.Current.Response.Write(sResponse);
        }
        #endregion

        #region RequestDataTables
        [WebMethod()]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public void RequestDataTables(string data)
        {
            System.IO.Directory.CreateDirectory(System.IO.Path.GetPathRoot(Environment.SystemDirectory + System.IO.Path.DirectorySeparatorChar) + "SierraDocs\\WSDL_Pelleno\\Logs");

            string mIP;
            try
            {
                mIP = GetIpAddress();
            }
            catch
            {
                mIP = string.Empty;
            }
            string sGUID = Guid.NewGuid().ToString();
            WriteRequestLog(MethodBase.GetCurrentMethod().Name, data, mIP, sGUID);

            RenleTro_Lib.PellenoUtils oUtils = new RenleTro_Lib.PellenoUtils();

            // The data parameter is only logged; GetDataTables receives just the IP and the GUID.
            System.IO.Stream streamResponse = (System.IO.Stream)oUtils.GetDataTables(mIP, sGUID);
            System.IO.StreamReader readerResponse = new System.IO.StreamReader(streamResponse);
            string sResponse = readerResponse.ReadToEnd();
            readerResponse.Close();
            streamResponse.Close();

            HttpContext.Current.Response.ContentType = "application/json;charset=utf-8";

            HttpContext.Current.Response.Write(sResponse);
        }
        #endregion

        #region ValidateFolioCliente
        [WebMethod()]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public void ValidateFolioCliente(string folio, string cliente)
        {
            System.IO.Directory.CreateDirectory(System.IO.Path.GetPathRoot(Environment.SystemDirectory + System.IO.Path.DirectorySeparatorChar) + "SierraDocs\\WSDL_Pelleno\\Logs");

            string mIP;
            try
            {
                mIP = GetIpAddress();
            }
            catch
            {
                mIP = string.Empty;
            }
            string sGUID = Guid.NewGuid().ToString();
            // Folio and cliente are logged together, then passed unchanged to the library's
            // validation call.
            WriteRequestLog(MethodBase.GetCurrentMethod().Name, folio + " / " + cliente, mIP, sGUID);

            RenleTro_Lib.PellenoUtils oUtils = new RenleTro_Lib.PellenoUtils();

            System.IO.Stream streamResponse = (System.IO.Stream)oUtils.ValidateFolioCliente(folio, cliente, mIP, sGUID);
            System.IO.StreamReader readerResponse = new System.IO.StreamReader(streamResponse);
            string sResponse = readerResponse.ReadToEnd();
            readerResponse.Close();
            streamResponse.Close();

            HttpContext.Current.Response.ContentType = "application/json;charset=utf-8";

            HttpContext.Current.Response.Write(sResponse);
        }
        #endregion

        #region MÉTODOS INTERNOS. ESTOS NO ESTARÁN DISPONIBLES PUBLICAMENTE

        #region GetIpAddress

        /// <summary>
        /// Reads the client address from the current request and returns it as text, swapping IPv6
        /// for an IPv4 address found through DNS. Returns null when the request has no host
        /// address.
        /// </summary>
        public string GetIpAddress()
        {
            string sIP = HttpContext.Current.Request.UserHostAddress;
            if (sIP == null) return null;

            IPAddress objIP = null;
            IPAddress.TryParse(sIP, out objIP);

            // For IPv6, such as ::1 from a local caller, it does a DNS host lookup and uses the
            // first IPv4 address in the list. First throws if the list has none, and callers catch
            // that.
            if (objIP.AddressFamily == AddressFamily.InterNetworkV6)
            {
                objIP = Dns.GetHostEntry(objIP).AddressList.First(x => x.AddressFamily == AddressFamily.InterNetwork);
            }

            return objIP.ToString();
        }
        #endregion

        #region WriteRequestLog
        /// <summary>
        /// Appends one line per call. The empty catch swallows any I/O error, so logging never
        /// stops a web method.
        /// </summary>
        public void WriteRequestLog(string strMethod, string strParams, string mIp, string sGUID)
        {
            try
            {
                // Seven fractional-second digits tell apart entries logged within the same second.
                string sToday = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:fffffff");
                using (System.IO.StreamWriter sW = new System.IO.StreamWriter(System.IO.Path.GetPathRoot(Environment.SystemDirectory + System.IO.Path.DirectorySeparatorChar) + "SierraDocs\\WSDL_Pelleno\\Logs\\WSDL_Pelleno.log", true))
                    sW.WriteLine(sToday + " >> /> SessionID: " + sGUID + " -- " + mIp.PadLeft(16, ' ') + " -- " + strMethod + " -- " + strParams);
            }
            catch
            {
            }
        }
        #endregion

        #endregion
    }

    #region Encryption

    /// <summary>
    /// Encrypts and decrypts strings with Rijndael in ECB mode. Encrypt and Decrypt must be given
    /// the same password.
    /// </summary>
    public class Encryption
    {
        public static string Encrypt(string text, string password)
        {
            // Byte Array Initialization
            byte[] utfData = Encoding.UTF8.GetBytes(text);
            // 32 bytes makes a 256-bit key, filled from the 16-byte MD5 hash of the password's
            // ASCII bytes.
            byte[] key = new byte[32];
            Array.Copy(new MD5CryptoServiceProvider().ComputeHash(Encoding.ASCII.GetBytes(password)), 0, key, 0, 16);
            // Array.Copy handles the overlap as if through a temporary buffer. Afterwards bytes
            // 0-14 are hash bytes 0-14, bytes 15-30 are hash bytes 0-15, and byte 31 stays zero.
            Array.Copy(key, 0, key, 15, 16);

            // Encryption
            RijndaelManaged rDel = new RijndaelManaged();
            rDel.Key = key;
            // ECB uses no IV, so Decrypt can rebuild the transform from the password alone. The
            // default padding fills out the last 16-byte block.
            rDel.Mode = CipherMode.ECB;
            ICryptoTransform cTransform = rDel.CreateEncryptor();

            // Return the encrypted data in a string
            return Convert.ToBase64String(cTransform.TransformFinalBlock(utfData, 0, utfData.Length));
        }

        /// <summary>
        /// Reverses Encrypt: it decodes the Base64, derives the key the same way and returns the
        /// plaintext as UTF-8. A different password normally fails the padding check and throws.
        /// </summary>
        public static string Decrypt(string text, string password)
        {
            // Byte Array Initialization
            byte[] encrData = Convert.FromBase64String(text);
            byte[] key = new byte[32];
            Array.Copy(new MD5CryptoServiceProvider().ComputeHash(Encoding.ASCII.GetBytes(password)), 0, key, 0, 16);
            // This must match Encrypt's key layout exactly, or decryption produces wrong bytes.
            Array.Copy(key, 0, key, 15, 16);

            // Decryption
            RijndaelManaged rDel = new RijndaelManaged();
            rDel.Key = key;
            rDel.Mode = CipherMode.ECB;
            ICryptoTransform cTransform = rDel.CreateDecryptor();

            // Return the decrypted data in a string
            return Encoding.UTF8.GetString(cTransform.TransformFinalBlock(encrData, 0, encrData.Length));
        }
    }

    #endregion
}
