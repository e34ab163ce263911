/*
 * Sends an identity-card image to the Tencent Cloud OCR IDCardOCR API and turns the reply into an
 * IdCardInfo. TXSDK_IDCardOCR reads the image file into Base64 with ImageToBase64 and hands it to
 * IDCardPost. IDCardPost builds a TC3-HMAC-SHA256 signed POST from the SecretId and SecretKey
 * fields, using the sha256Hex and hmac256 helpers, and returns the raw JSON. The portrait crop in
 * the reply is written to a JPEG under the application's Temp folder by Base64ToImage, warning
 * codes become a message, and the recognised fields are copied over. Failures are recorded on
 * m_err and on the returned object rather than thrown, and the input image is deleted after each
 * call.
 */
using ESBaseK;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Text;
using System.Drawing;
using System.IO;
using System.Security.Cryptography;
using System.Net;

namespace ObmeNix.Models
{
    /// <summary>
    /// Keeps the API credentials used for signing; m_err, written in the catch block, is inherited
    /// from ESBaseObj.
    /// </summary>
    public class TencentCloudHelper : ESBaseObj
    {
        string SecretId;
        string SecretKey;
        string CT_JSON;
        UTF8Encoding m_Encoding;
        /// <summary>
        /// Defaults are assigned first and then overwritten by the arguments, so the fields end up
        /// holding exactly what the caller passed, null included.
        /// </summary>
        public TencentCloudHelper(string secretId, string secretKey, string ap = "ap-beijing")
        {
            SecretId = "";
            SecretKey = "";
            CT_JSON = "application/json; charset=utf-8";
            m_Encoding = new UTF8Encoding();
            SecretId = secretId;
            SecretKey = secretKey;
        }

        public IdCardInfo TXSDK_IDCardOCR(string imgPath, string FrontOrBack, string UrlDomain)
        {
            IdCardInfo obj = new IdCardInfo();
            try
            {
                string imgBase64 = ImageToBase64(imgPath);

                string jsonStr = "";
                jsonStr = IDCardPost("ocr", imgBase64);
                JObject jsonObj = JsonConvert.DeserializeObject<JObject>(jsonStr);
                JObject jsonRes = JsonConvert.DeserializeObject<JObject>(jsonObj["Response"].ToString());
                // Response and AdvancedInfo are re-parsed from their text, which lets AdvancedInfo
                // arrive either as a JSON string or as an object.
                JObject jsonCont = JsonConvert.DeserializeObject<JObject>(jsonRes["AdvancedInfo"].ToString());

                string PhotoNo = Pubfunc.RandomNo();
                string FileName = PhotoNo + ".jpg";
                // The same random number names the file and is returned as PhotoNo. If the Temp
                // folder under the app root is absent, Base64ToImage returns false and the photo
                // fields stay empty.
                string SavePath = System.Web.HttpRuntime.AppDomainAppPath + @"\Temp\" + FileName;
                if (Base64ToImage(jsonCont["Portrait"].ToString(), SavePath))
                {
                    obj.PhotoUrl = UrlDomain + "/Temp/" + FileName;
                    obj.PhotoPath = SavePath;
                    obj.PhotoNo = PhotoNo;
                }
                string warnInfos = jsonCont["WarnInfos"].ToString();
                string error = "";
                // WarnInfos is compared as its JSON text, so only a literal 0 means no warning.
                // For a list the checks run in order, so "[-9103,-9106]" gets the -9103 message,
                // and a list with none of the three codes is appended verbatim.
                if (warnInfos != "0")
                {
                    error = "卡片疑似有问题！";
                    if (warnInfos.Contains("-9102"))
                    {
                        error += "请检查卡片背面是否正确！";
                    }
                    else if (warnInfos.Contains("-9103"))
                    {
                        error += "卡片可能因为光线原因出现不规范阴影！";
                    }
                    else if (warnInfos.Contains("-9106"))
                    {
                        error += "卡片正反面可能接反了！";
                    }
                    else
                    {
                        error += warnInfos;
                    }
                }

                // Identity fields are read from Response itself, not from AdvancedInfo; a missing
                // key throws here and sends control to the catch.
                obj.Name = jsonRes["Name"].ToString();
                obj.Sex = jsonRes["Sex"].ToString();
                obj.Nation = jsonRes["Nation"].ToString();
                obj.Address = jsonRes["Address"].ToString();
                obj.IdNum = jsonRes["IdNum"].ToString();
                obj.ValidDate = jsonRes["ValidDate"].ToString();
                obj.Birth = jsonRes["Birth"].ToString();
                obj.Authority = jsonRes["Authority"].ToString();
                obj.WarnInfos = error;
            }
            catch (Exception e)
            {
                m_err.SetError(-1, "读取错误，请检查图片质量！" + e.Message, "");
                obj.Error = e.Message;
            }
            finally
            {
                // The image at imgPath is removed whether recognition succeeded or not, so callers
                // cannot reuse that path afterwards.
                File.Delete(imgPath);
            }

            return obj;
        }

        /// <summary>
        /// 将一个图片文件转为Base64字符串
        /// </summary>
        /// <param name="fileFullName">图片文件的绝对路径</param>
        /// <returns>返回Base64字符串</returns>
        public static String ImageToBase64(string fileFullName)
        {
            // The image is decoded and re-encoded rather than read as raw bytes, and any failure
            // returns null instead of throwing.
            try
            {
                Bitmap bmp = new Bitmap(fileFullName);
                MemoryStream ms = new MemoryStream();
                // 获取图片类型
                string fileExtension = fileFullName.Substring(fileFullName.LastIndexOf('.') + 1, fileFullName.Length - fileFullName.LastIndexOf('.') - 1).ToLower();
                //设置image文件保存格式
                var type = fileExtension == "png" ? System.Drawing.Imaging.ImageFormat.Png :
                    (fileExtension == "jpg" || fileExtension == "jpeg") ? System.Drawing.Imaging.ImageFormat.Jpeg :
                    fileExtension == "bmp" ? System.Drawing.Imaging.ImageFormat.Bmp :
                    fileExtension == "gif" ? System.Drawing.Imaging.ImageFormat.Gif : System.Drawing.Imaging.ImageFormat.Jpeg;
                // Extensions other than png, jpg, jpeg, bmp and gif fall through to JPEG.
                bmp.Save(ms, type);
                byte[] byteImage = new Byte[ms.Length];
                // Save leaves the stream position at the end, so it is rewound before reading the
                // bytes back.
                ms.Position = 0;
                ms.Read(byteImage, 0, (int)ms.Length);
                ms.Close();
                bmp.Dispose();
                return Convert.ToBase64String(byteImage);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Writes the decoded image as JPEG whatever its source format. It returns false instead of
        /// throwing on bad Base64, undecodable image data or an unwritable path.
        /// </summary>
        public static bool Base64ToImage(String strbase64, String imgPath)
        {
            try
            {
                byte[] arr = Convert.FromBase64String(strbase64);
                MemoryStream ms = new MemoryStream(arr);
                Bitmap bmp = new Bitmap(ms);
                bmp.Save(imgPath, System.Drawing.Imaging.ImageFormat.Jpeg);
                ms.Close();
                bmp.Dispose();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// HMAC-SHA256 of the UTF-8 bytes of msg under key; IDCardPost chains four of these calls
        /// to derive the signature.
        /// </summary>
        private byte[] hmac256(byte[] key, string msg)
        {
            byte[] data = m_Encoding.GetBytes(msg);
            using (HMACSHA256 mac = new System.Security.Cryptography.HMACSHA256(key))
            {
                return mac.ComputeHash(data);
            }
        }

        /// <summary>
        /// Lowercase hex SHA-256 of the UTF-8 text: BitConverter's dashes are removed, leaving 64
        /// hex characters.
        /// </summary>
        private string sha256Hex(string s)
        {
            System.Security.Cryptography.SHA256Managed sha256 = new System.Security.Cryptography.SHA256Managed();
            byte[] byte1 = m_Encoding.GetBytes(s);
            byte[] byte2 = sha256.ComputeHash(byte1);
            sha256.Clear();
            return BitConverter.ToString(byte2).ToLower().Replace("-", "");
        }

        /// <summary>
        /// Builds and sends one signed IDCardOCR request and returns the response body unparsed; ap
        /// becomes the X-TC-Region header.
        /// </summary>
        public string IDCardPost(string ap, string imgBase64)
        {
            TimeSpan ts = DateTime.Now - TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1));            //时间戳
            // Whole seconds since the Unix epoch; this one value is sent as X-TC-Timestamp and
            // also placed in the string to sign, and the two must match.
            string time_stamp = Convert.ToInt64(ts.TotalSeconds).ToString();

            DateTime dt = DateTime.Now;                       //当前时间
            string date = dt.ToString("yyyy-MM-dd");

            string service = "ocr";                           //产品名简写
            string host = "ocr.tencentcloudapi.com";                      //请求的域名
            string endpoint = "https://" + host;              //请求地址
            string action = "IDCardOCR";                      //操作名称
            string version = "2018-11-19";                    //版本号
            string service_region = ap;      //请服务的区域，如ap-shanghai

            string signedHeaders = "content-type;host";
            string payload;  //请求参数
            string hashedRequestPayload, canonicalRequest, hashedCanonicalRequest, stringToSign;

            // Config is serialized separately, so it travels as a JSON string inside the body. The
            // text hashed here must be byte-for-byte the body posted below.
            payload = JsonConvert.SerializeObject(new
            {
                Name = "IDCardOCR",
                Config = JsonConvert.SerializeObject(new { CropIdCard = true, CropPortrait = true, CopyWarn = true, BorderCheckWarn = true }),
                ImageBase64 = imgBase64
            });

            //参考{#sign-process#}章节拼接CanonicalRequestString
            hashedRequestPayload = sha256Hex(payload);
            // Canonical request: method, path "/", an empty query string, the two headers, the
            // blank line that ends them, the signed header list and the payload hash. The
            // content-type text must match CT_JSON sent below, or the signature will not verify.
            canonicalRequest = "POST" + "\n"
                + "/" + "\n"
                + "" + "\n"
                + "content-type:application/json; charset=utf-8\n"
                + "host:" + host + "\n"
                + "" + "\n"
                + signedHeaders + "\n"
                + hashedRequestPayload;

            Console.Write(canonicalRequest);

            //参考{#sign-process#}章节拼接待签名字符串
            hashedCanonicalRequest = sha256Hex(canonicalRequest);
            // String to sign: the algorithm, the timestamp, the credential scope
            // date/service/tc3_request and the hash of the canonical request.
            stringToSign = "TC3-HMAC-SHA256" + "\n"
                + time_stamp + "\n"
                + date + "/" + service + "/" + "tc3_request" + "\n"
                + hashedCanonicalRequest;

            Console.Write(stringToSign);

            //参考{#sign-process#}章节计算签名
            byte[] secretDate = hmac256(m_Encoding.GetBytes("TC3" + SecretKey), date);
            byte[] secretService = hmac256(secretDate, service);
            byte[] secretSigning = hmac256(secretService, "tc3_request");
            string signature = BitConverter.ToString(hmac256(secretSigning, stringToSign)).ToLower().Replace("-", "");

            //参考{#sign-process#}章节拼接Authorization
            string authorization = "TC3-HMAC-SHA256"
                + " "
                + "Credential=" + SecretId + "/" + date + "/" + service + "/" + "tc3_request" + ", "
                + "SignedHeaders=" + signedHeaders + ", "
                + "Signature=" + signature;

            string response = "";
            //申请HTTP请求
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(endpoint);
            req.Method = "POST";
            req.ContentType = CT_JSON;
            req.Host = host;
            req.Headers.Add("Authorization", authorization);
            req.Headers.Add("X-TC-Action", action);
            req.Headers.Add("X-TC-Timestamp", time_stamp);
            req.Headers.Add("X-TC-Version", version);
            req.Headers.Add("X-TC-Region", service_region);
            byte[] data = System.Text.Encoding.UTF8.GetBytes(payload);
            // ContentLength is the UTF-8 byte count, which differs from the character count
            // whenever the payload holds non-ASCII text.
            req.ContentLength = data.Length;

            using (Stream newStream = req.GetRequestStream())
            {
                newStream.Write(data, 0, data.Length);
                newStream.Close();
            }

            //发起HTTP请求
            HttpWebResponse resp = (HttpWebResponse)req.GetResponse();
            Stream stream_response = resp.GetResponseStream();
            using (StreamReader reader = new StreamReader(stream_response, System.Text.Encoding.UTF8))
            {
                response = reader.ReadToEnd();
            }

            return response;
        }
    }
}
