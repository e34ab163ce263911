/*
 * Reads an identity-card image from a local path, converts it with ImageToBase64, sends it to the
 * Tencent Cloud OCR IDCardOCR action and maps the JSON reply onto an IdCardInfo. IDCardPost builds
 * a TC3-HMAC-SHA256 signed POST from the SecretId and SecretKey stored by the constructor.
 * sha256Hex hashes the canonical request and the body, and hmac256 chains the key derivation.
 * TXSDK_IDCardOCR then reads the Response object, saves the returned portrait as a JPEG through
 * Base64ToImage, and turns warning codes into a message. The source image is deleted in a finally
 * block on every path out of the method.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Drawing;

namespace EsWeb.Models
{
    public partial class TencentCloudHelper : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// SecretId goes into the Credential part of the Authorization header. SecretKey seeds the
        /// HMAC chain as "TC3" + SecretKey.
        /// </summary>
        private string SecretId = "";
        private string SecretKey = "";
        /// <summary>
        /// Sent as the request's Content-Type and also written into the signed canonical headers,
        /// so both uses must stay byte-identical or the signature will not verify.
        /// </summary>
        private string CT_JSON = "application/json; charset=utf-8";
        /// <summary>
        /// Every string that is hashed or HMAC-signed is turned into bytes with this UTF-8 encoder.
        /// </summary>
        private UTF8Encoding m_Encoding = new UTF8Encoding();

        /// <summary>
        /// Stores the key pair that signs each IDCardPost call made through this instance.
        /// </summary>
        public TencentCloudHelper(string secretId, string secretKey, string ap = "ap-beijing")
        {

            SecretId = secretId;
            SecretKey = secretKey;


    }




        //校验身份证

        public IdCardInfo TXSDK_IDCardOCR(string imgPath, string FrontOrBack, string UrlDomain)
        {

            // This object is returned on every path; on failure only WarnInfos or Error is filled.
            IdCardInfo idcardInfo = new IdCardInfo();
            try {
                string img = ImageToBase64(imgPath);// imgPath   d://test111.jpg 这种写法


                string body = "";


                // The region is fixed to ap-beijing here; it becomes the X-TC-Region header.
                body = IDCardPost("ap-beijing", img);


                JObject json2 = JsonConvert.DeserializeObject<JObject>(body);


                #region 返回错误
                // The Response object holds either the recognised fields plus AdvancedInfo, or an
                // Error object. Whether AdvancedInfo is present decides which branch runs.
                JObject jsonErr = JsonConvert.DeserializeObject<JObject>(json2["Response"].ToString());

                string WarnInfos = "";

                if (jsonErr["AdvancedInfo"] != null)
                {


                    // AdvancedInfo is parsed again from its text form so that Portrait and
                    // WarnInfos can be read as keys.
                    JObject jsonAdvancedInfo = JsonConvert.DeserializeObject<JObject>(jsonErr["AdvancedInfo"].ToString());

                    // The random number names the saved portrait file and is also stored as
                    // PhotoNo.
                    string strValue = Pubfunc.RandomNo();

                    string chartPath, imgName;
                    imgName = strValue + ".jpg";
                    chartPath = Util.GetChartPath(imgName);
                    if (Base64ToImage(jsonAdvancedInfo["Portrait"].ToString(), chartPath))
                    {
                        idcardInfo.PhotoUrl = UrlDomain + "chart/" + imgName;
                        idcardInfo.PhotoPath = chartPath;

                        idcardInfo.PhotoNo = strValue;
                    }

                    // This is the JSON array's text; the exact string "[]" is treated below as "no
                    // warnings".
                    WarnInfos = jsonAdvancedInfo["WarnInfos"].ToString();
                }
                else {

                    // On the error branch the service's message is returned in WarnInfos with no
                    // other fields set. The finally block still deletes the image.
                    JObject jErr = JsonConvert.DeserializeObject<JObject>(jsonErr["Error"].ToString());

                    idcardInfo.WarnInfos = jErr["Message"].ToString();

                    return idcardInfo;
                    
                }


                string isRecognition = "";


                if (WarnInfos != "[]") {

                    isRecognition = "身份证录入发现潜在隐患，报错如下：";
                    // Codes are tested in a fixed order and only the first match is reported. For
                    // "[9103,9106]" only the 9103 message appears. Unknown codes fall back to the
                    // raw array text.
                    if (WarnInfos.Contains("9102"))
                    {

                        isRecognition += "该证件为复印件";
                    }
                    else if (WarnInfos.Contains("9103"))
                    {
                        isRecognition += "该证件为翻拍照片";
                    }
                    else if (WarnInfos.Contains("9106"))
                    {
                        isRecognition += "该证件经过图片处理程序修改";
                    }
                    else
                    {
                        isRecognition += WarnInfos;
                    }


                }


                #endregion


                // A key missing from Response makes the indexer return null, and ToString then
                // throws. The catch below turns that into Error.
                idcardInfo.Name = jsonErr["Name"].ToString();

                     idcardInfo.Sex = jsonErr["Sex"].ToString();

                     idcardInfo.Nation = jsonErr["Nation"].ToString();

                     idcardInfo.Address = jsonErr["Address"].ToString();

                     idcardInfo.IdNum = jsonErr["IdNum"].ToString();

                     idcardInfo.ValidDate = jsonErr["ValidDate"].ToString();

                     idcardInfo.Birth = jsonErr["Birth"].ToString();

                    idcardInfo.Authority = jsonErr["Authority"].ToString();



                // Stays empty when WarnInfos was "[]".
                idcardInfo.WarnInfos = isRecognition;
            }
            catch (Exception e) {
                // Failures are recorded both in m_err and in the returned object's Error, instead
                // of propagating to the caller.
                m_err.SetError(-1, "Error in TXSDK_IDCardOCR(): " + e.Message);
                idcardInfo.Error = e.Message;
            }
            finally {

                // Removes the uploaded source image whether recognition succeeded, returned an
                // error, or threw.
                System.IO.File.Delete(imgPath);
            }

            return idcardInfo;


        }

        /// <summary>
        /// Base64 to Image
        /// </summary>
        /// <param name="strbase64"></param>
        /// <param name="imgPath"></param>
        /// <returns></returns>
        public static bool Base64ToImage(string strbase64, string imgPath)
        {
            // Any failure returns false instead of throwing, such as invalid Base64, bytes that
            // are not an image, or a path that cannot be written. The output is always re-encoded
            // as JPEG.
            try
            {
                //将Base64字符串转换为Byte数组
                byte[] imgbyte = Convert.FromBase64String(strbase64);

                //通过MemoryStream将Byte数组转换为Image
                System.IO.MemoryStream ms = new System.IO.MemoryStream(imgbyte);

                // A Bitmap needs its source stream open while it is in use, so the stream is
                // closed only after Save.
                System.Drawing.Image img = new System.Drawing.Bitmap(ms);
                img.Save(imgPath, System.Drawing.Imaging.ImageFormat.Jpeg);
                ms.Close();
                img.Dispose();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }


        /// <summary>
        /// 计算签名函数
        /// </summary>
        /// <param name="key"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        private byte[] hmac256(byte[] key, string msg)
        {
            // Returns the raw 32-byte MAC, not hex, so that IDCardPost can feed each result in as
            // the key for the next step.
            byte[] data = m_Encoding.GetBytes(msg);
            using (HMACSHA256 mac = new HMACSHA256(key)) 
            {
                return mac.ComputeHash(data);
            }
        }


        /// <summary>
        /// 计算哈希值函数
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        private string sha256Hex(string s)
        {
            // Produces 64 lowercase hex characters. BitConverter's "AB-CD-…" becomes "abcd…".
            var algo = new System.Security.Cryptography.SHA256Managed();
            byte[] b = m_Encoding.GetBytes(s);
            byte[] hash = algo.ComputeHash(b);
            algo.Clear();

            return BitConverter.ToString(hash).ToLower().Replace("-", "");

        }





        /// <summary>
        /// 接口请求函数
        /// </summary>
        /// <param name="ap">地域参数（传入ap-beijing）</param>
        /// <param name="imgBase64">Body.Image.imgBase64.replace('\n', '').replace('\r', '') 图片base64编码，同Url和ImageUrl二选一转，且Body编码后大小不超过3M，为避免超过大小限制，推荐使用Url或ImageUrl</param>
        /// <returns></returns>
        public string IDCardPost(string ap, string imgBase64)
        {

            // 系统公共参数，
            DateTime startTime = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));
            var service = "ocr";
            var host = "ocr.tencentcloudapi.com";
            var region = ap;
            var action = "IDCardOCR";
            var version = "2018-11-19";
            var algorithm = "TC3-HMAC-SHA256";
            // Both sides of the subtraction are local time, so the time-zone offset cancels and
            // the result is whole Unix seconds, as sent in X-TC-Timestamp.
            TimeSpan ts = DateTime.Now - startTime;
            var timestamp = Convert.ToInt64(ts.TotalSeconds).ToString();
            // This date string appears in credentialScope and in the first HMAC step, so both must
            // use this same value.
            string date = DateTime.Now.ToString("yyyy-MM-dd");


            // ************* 步骤 1：拼接规范请求串 *************
            var httpRequestMethod = "POST";
            var canonicalURI = "/";
            var canonicalQueryString = "";
            // Header names are lowercase and each line ends in "\n". signedHeaders must list the
            // same names in the same order.
            var canonicalHeaders = "content-type:"+ CT_JSON + "\n"
                + "host:" + host + "\n";
            var signedHeaders = "content-type;host";


            // 请求体信息
            var body = new { se = "FRONT", Config = JsonConvert.SerializeObject(new { CropPortrait = true, CropIdCard = true, CopyWarn = true, BorderCheckWarn = true }), imgBase64 = imgBase64 };
            // The body is serialised once, and this exact string is both hashed and sent.
            // Serialising it again could change the bytes and break the signature. Config is
            // nested as a JSON string, not as an object.
            string strBody = JsonConvert.SerializeObject(body);

            var canonicalBodyHash = sha256Hex(strBody);


           // canonicalHeaders already ends in "\n", so the extra "\n" leaves the blank line
           // between headers and the signed-header list.
           var canonicalRequest = httpRequestMethod + "\n"
                + canonicalURI + "\n"
                + canonicalQueryString + "\n"
                + canonicalHeaders + "\n"
                + signedHeaders + "\n"
                + canonicalBodyHash;
            Console.Write(canonicalRequest);
            // Logs the full canonical request and string-to-sign. They contain no key material,
            // only hashes and header values.
            StateManager.log.log("\r\n canonicalRequest: " + canonicalRequest);

            // ************* 步骤 2：拼接待签名字符串 *************
            var credentialScope = date + "/" + service + "/tc3_request";
            var hashedCanonicalRequest = sha256Hex(canonicalRequest);
            var stringToSign = algorithm + "\n"
                + timestamp + "\n"
                + credentialScope + "\n"
                + hashedCanonicalRequest;
            Console.Write(stringToSign);
            StateManager.log.log("\r\n stringToSign: " + stringToSign);

            // ************* 步骤 3：计算签名 *************

            var secretDate = hmac256(m_Encoding.GetBytes("TC3" + SecretKey), date);
            var secretService = hmac256(secretDate, service);
            var secretSigning = hmac256(secretService, "tc3_request");
            var signature =  BitConverter.ToString(hmac256(secretSigning, stringToSign)).ToLower().Replace("-", "");

            // ************* 步骤 4：拼接 Authorization *************
            var authorization = algorithm + " "
                + "Credential=" + SecretId + "/" + credentialScope + ", "
                + "SignedHeaders=" + signedHeaders + ", "
                + "Signature=" + signature;

            string strRes = "";
           
            // The URL host must equal the host value that was signed in canonicalHeaders.
            var req = (HttpWebRequest)System.Net.WebRequest.Create("https://ocr.tencentcloudapi.com/");
            req.Method = "POST";
            req.ContentType = CT_JSON;
            req.Host = host;
            req.Headers.Add("Authorization", authorization);
            req.Headers.Add("X-TC-Action", action);
            // Must be the same timestamp string used in stringToSign.
            req.Headers.Add("X-TC-Timestamp", timestamp.ToString());
            req.Headers.Add("X-TC-Version", version);
            req.Headers.Add("X-TC-Region", region);

            // These are the same UTF-8 bytes that were hashed as strBody.
            var data = System.Text.Encoding.UTF8.GetBytes(strBody);
            req.ContentLength = data.Length;


            using (var stream = req.GetRequestStream())
            {
                stream.Write(data, 0, data.Length);
                stream.Close();
            }

            // A non-2xx reply makes GetResponse throw WebException. It is not caught here, so it
            // reaches TXSDK_IDCardOCR's catch block.
            using (var resp = (HttpWebResponse)req.GetResponse())
            {
                var stream = resp.GetResponseStream();
                using (var reader = new StreamReader(stream, System.Text.Encoding.UTF8))
                {
                    strRes = reader.ReadToEnd();
                }

            }
            return strRes ;
        }

    }
}
