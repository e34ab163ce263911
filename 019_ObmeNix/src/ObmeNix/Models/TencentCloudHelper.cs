/*
 * Sends an identity card image to the Tencent Cloud IDCardOCR API and turns the JSON answer into
 * an IdCardInfo. TXSDK_IDCardOCR reads the image file as base64 and calls IDCardPost. It then
 * saves the returned portrait under the application's photo folder, maps the text fields and
 * warnings, and deletes the input file whatever the outcome. IDCardPost signs the request with
 * TC3-HMAC-SHA256 through hmac256 and sha256Hex and returns the raw response body. ImageToBase64
 * and Base64ToImage report failure by returning null or false instead of throwing.
 */
using Newtonsoft.Json;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using Newtonsoft.Json.Linq;
using ObmeNix;

namespace ObmeNix.Models
{
    public class TencentCloudHelper : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }

        /// <summary>
        /// SecretId goes into the Authorization header; SecretKey only seeds the signing key chain.
        /// </summary>
        private string SecretId, SecretKey;

        /// <summary>
        /// Must stay identical to the content-type line in the canonical request, because that
        /// header is one of the signed ones.
        /// </summary>
        string CT_JSON = "application/json; charset=utf-8";
        private UTF8Encoding m_Encoding = new UTF8Encoding();


        public TencentCloudHelper(string secretId, string secretKey, string ap = "ap-beijing")
        {
            SecretId = secretId; 
            SecretKey = secretKey;
        }

        /// <summary>
        /// The region passed is always ap-beijing, an empty side becomes "FRONT" and any other side
        /// is upper-cased. An exception, including a missing JSON field, goes into m_err and Error
        /// and leaves fields set so far in place.
        /// </summary>
        public IdCardInfo TXSDK_IDCardOCR(string imgPath, string FrontOrBack, string UrlDomain)
        {
            IdCardInfo rebackStruct = new IdCardInfo();
            try
            {
                string base64 = TencentCloudHelper.ImageToBase64(imgPath);
                string dwResult = "";
                dwResult = IDCardPost("ap-beijing", base64, string.IsNullOrEmpty(FrontOrBack) ? "FRONT" : FrontOrBack.ToUpper());
                JObject jsonBaseResult = JsonConvert.DeserializeObject<JObject>(dwResult);
                // Text fields are read from Response, while Portrait and WarnInfos are read from
                // Response.Data.
                JObject jsonResponseResult = JsonConvert.DeserializeObject<JObject>(jsonBaseResult["Response"].ToString());
                JObject jsonRersultData = JsonConvert.DeserializeObject<JObject>(jsonResponseResult["Data"].ToString());



                //头像
                string pathsImgName = Pubfunc.RandomNo();
                string strImgName = pathsImgName + ".jpg";
                // The portrait is written as a JPEG named by Pubfunc.RandomNo() into photo under
                // the application root, and the URL is UrlDomain plus the same relative name.
                string strImgPath = System.Web.HttpRuntime.AppDomainAppPath + "photo\\" + strImgName;
                if (TencentCloudHelper.Base64ToImage(jsonRersultData["Portrait"].ToString(), strImgPath))
                {
                    rebackStruct.PhotoUrl = UrlDomain + "photo/" + strImgName;
                    rebackStruct.PhotoPath = strImgPath;
                    rebackStruct.PhotoNo = pathsImgName;
                }


                //警告
                string dwWarnInfos = jsonRersultData["WarnInfos"].ToString();

                string strWarnInfos = "";

                // Only the exact text "0" means no warning; otherwise the first code found in the
                // order -9100, -9101, -9102 picks the message. So text containing both -9101 and
                // -9102 gets the -9101 message, and unmatched text is appended as is.
                if (dwWarnInfos != "0")
                {
                    strWarnInfos = "错误的身份证：";


                    if (dwWarnInfos.Contains("-9100"))
                    {
                        strWarnInfos += "身份证为伪造的图像";
                    }
                    else if (dwWarnInfos.Contains("-9101"))
                    {
                        strWarnInfos += "身份证不合法可信图片";
                    }
                    else if (dwWarnInfos.Contains("-9102"))
                    {
                        strWarnInfos += "身份证为复印件";
                    }
                    else
                    {
                        strWarnInfos += dwWarnInfos;
                    }

                }


                rebackStruct.Name = jsonResponseResult["Name"].ToString();
                rebackStruct.Sex = jsonResponseResult["Sex"].ToString();
                rebackStruct.Nation = jsonResponseResult["Nation"].ToString();
                rebackStruct.Address = jsonResponseResult["Address"].ToString();
                rebackStruct.IdNum = jsonResponseResult["IdNum"].ToString();
                rebackStruct.ValidDate = jsonResponseResult["ValidDate"].ToString();
                rebackStruct.Birth = jsonResponseResult["Birth"].ToString();
                rebackStruct.Authority = jsonResponseResult["Authority"].ToString();
                rebackStruct.WarnInfos = strWarnInfos;

            }
            catch (Exception ex)
            {
                this.m_err.SetError( -1, "腾讯云远程接口出现异常:" + ex.Message );
                rebackStruct.Error = ex.Message;
            }
            finally
            {
                // Runs on success and failure, so the input image is removed even when the OCR
                // call fails.
                File.Delete(imgPath);
            }


            return rebackStruct;
        }


        /// <summary>   
        /// 功能描述 : 图片转换成base64编码   
        /// </summary>   
        public static String ImageToBase64(string fileFullName)
        {
            try
            {
                Bitmap imge = new Bitmap(fileFullName);//指定的图片地址   

                MemoryStream msStream = new MemoryStream();
                // The extension is the text after the last dot, lower-cased: "id.JPEG" gives
                // "jpeg"; with no dot the whole path is used and falls through to JPEG.
                string imgType = fileFullName.Substring(fileFullName.LastIndexOf('.') + 1, fileFullName.Length - fileFullName.LastIndexOf('.') - 1).ToLower();

                // The image is re-encoded in the format its extension names, so the base64 is of
                // the re-saved bytes, not of the original file.
                ImageFormat imgFormat = (imgType == "png") ? ImageFormat.Png
                    : (imgType == "jpg" || imgType == "jpeg") ? ImageFormat.Jpeg
                    : (imgType == "bmp") ? ImageFormat.Bmp
                    : (imgType == "gif") ? ImageFormat.Gif
                    : ImageFormat.Jpeg;

                imge.Save(msStream, imgFormat);
                byte[] imageBytes = new byte[msStream.Length];
                msStream.Position = 0;
                msStream.Read(imageBytes, 0, (int)msStream.Length);
                //转为Base64时，使用Convert.ToBase64String()方法   
                msStream.Close();
                imge.Dispose();
                return Convert.ToBase64String(imageBytes);
            }
            catch (Exception ex)
            {
              // A missing or unreadable file yields null rather than an exception.
              return null;
            }
 
        }

        /// <summary>   
        /// 功能描述 : base64编码转换成图片   
        /// </summary>   
        public static bool Base64ToImage(string strbase64, string imgPath)
        {
            //将Base64字符串转换为byte数组    
            try
            {
                // The decoded bytes must form an image; they are always saved as JPEG whatever
                // their own format.
                byte[] arr = Convert.FromBase64String(strbase64);
                //创建内存流   
                MemoryStream msStream = new MemoryStream(arr);
                //创建Bitmap对象   
                Bitmap bt = new Bitmap(msStream);
                //指定保存的文件格式   
                ImageFormat imgFormat = ImageFormat.Jpeg;
                //保存   
                bt.Save(imgPath, imgFormat);
                msStream.Close();
                bt.Dispose();
                return true;
            }
            catch (Exception ex)
            {
                // Invalid base64, non-image bytes or an unwritable path all end here as false.
                return false;
            }
        }

        #region  post
        /// <summary>
        /// HMAC-SHA256 of the UTF-8 bytes of msg under key; the raw bytes feed the next link of the
        /// key chain.
        /// </summary>
        private byte[] hmac256(byte[] key, string msg)
        {
            byte[] data = m_Encoding.GetBytes(msg);
            using (HMACSHA256 mac = new HMACSHA256(key))
            {
                return mac.ComputeHash(data);
            }
        }

        /// <summary>
        /// Returns the digest as lowercase hex without separators: BitConverter's "AB-01-..."
        /// becomes "ab01...".
        /// </summary>
        private string sha256Hex(string s)
        {
            SHA256Managed sha256 = new SHA256Managed();
            byte[] bytes = m_Encoding.GetBytes(s);
            byte[] hash = sha256.ComputeHash(bytes);
            sha256.Clear();
            return BitConverter.ToString(hash).ToLower().Replace("-", "");
        }


        /// <summary>
        /// The CardSide in the payload is "FRONT" unless another side is given. Any non-success
        /// HTTP status makes GetResponse throw, which the caller catches.
        /// </summary>
        public string IDCardPost(string ap, string imgBase64)
        {
            return IDCardPost(ap, imgBase64, "FRONT");
        }

        private string IDCardPost(string ap, string imgBase64, string cardSide)
        {
            DateTime startTime = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            string service = "ocr";
            string host = "ocr.tencentcloudapi.com";
            string endpoint = ap;
            string action = "IDCardOCR";
            string version = "2018-11-19";
            // Seconds since 1970-01-01; DateTime.Now and the converted epoch are both local time,
            // so the zone offset cancels.
            string stimestamp = Convert.ToInt64((DateTime.Now - startTime).TotalSeconds).ToString();
            // The credential scope uses the UTC day, and the same date string keys the first HMAC
            // below.
            string date = DateTime.UtcNow.ToString("yyyy-MM-dd");
            string algorithm = "TC3-HMAC-SHA256";
            string requestTimestamp = stimestamp;
            string credentialScope = date + "/" + service + "/tc3_request";
            string resultAddDesc = "";


            // ConfigBase64 is itself serialized JSON, so it travels as a string value nested
            // inside the payload.
            string payloadBase64Data = JsonConvert.SerializeObject(new
            {
                CardSide = cardSide,
                ConfigBase64 = JsonConvert.SerializeObject(new { CropPortrait = true, CropIdCard = true, CopyWarn = true, BorderCheckWarn = true }),
                ImageBase64 = imgBase64
            });

            // Lines are: method, path "/", empty query, the two headers each ending in a newline,
            // a blank line, the signed header list, and the hex SHA-256 of the exact payload
            // string sent below.
            string CanonicalRequest =
            "POST\n"
            + "/\n"
            + "\n"
            + "content-type:application/json; charset=utf-8\n"
            + "host:" + host + "\n"
            + "\n"
            + "content-type;host\n"
            + sha256Hex(payloadBase64Data);

            Console.Write(CanonicalRequest);

            string StringToSign =
            algorithm + "\n" +
            requestTimestamp + "\n" +
            credentialScope + "\n" +
            sha256Hex(CanonicalRequest);
            Console.Write(StringToSign);

            // ************* 步骤 3：计算签名 *************
            byte[] TC3SecretKey = m_Encoding.GetBytes("TC3" + SecretKey);
            // The signing key is chained: "TC3"+SecretKey keys the date, that result keys the
            // service name, and that keys "tc3_request"; the final key signs StringToSign.
            byte[] secretDate = hmac256(TC3SecretKey, date);
            byte[] secretService = hmac256(secretDate, service);
            byte[] secretSigning = hmac256(secretService, "tc3_request");
            string signature = BitConverter.ToString(hmac256(secretSigning, StringToSign)).ToLower().Replace("-", "");
            Console.Write(signature);


            // ************* 步骤 4：拼接 Authorization *************
            string Authorization = algorithm + " " +
                "Credential=" + SecretId + "/" + credentialScope + ", " +
                "SignedHeaders=content-type;host, " +
                "Signature=" + signature;
            Console.Write(Authorization);

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create("https://" + host);
            req.Method = "POST";
            req.ContentType = CT_JSON;
            // Must equal the host in the canonical request, since host is a signed header.
            req.Host = host;
            req.Headers.Add("X-TC-Authorization", Authorization);
            req.Headers.Add("X-TC-Action", action);
            req.Headers.Add("X-TC-Timestamp", requestTimestamp);
            req.Headers.Add("X-TC-Version", version);
            req.Headers.Add("X-TC-Region", endpoint);
            // These bytes must match what was hashed into the canonical request; both come from
            // the same string encoded as UTF-8.
            byte[] payload = System.Text.Encoding.UTF8.GetBytes(payloadBase64Data);
            req.ContentLength = payload.Length;
            using (Stream stream = req.GetRequestStream())
            {
                stream.Write(payload, 0, payload.Length);
                stream.Close();
            }
            HttpWebResponse resp = (HttpWebResponse)req.GetResponse();
            // The whole body is read as UTF-8 text and returned unparsed.
            Stream st = resp.GetResponseStream();
            using (StreamReader reader = new StreamReader(st, Encoding.UTF8))
            {
                resultAddDesc = reader.ReadToEnd();
            }
            return resultAddDesc;
        }

        #endregion


    }
}
