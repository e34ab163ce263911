/*
 * Sends an invoice image, or one page of a PDF, to the Tencent Cloud VatInvoiceOCR action through
 * the base class's ApiPost, and turns the JSON reply into an OCRInfo. Header fields go into Infos,
 * skipping remarks, the QR code and column-style names. Each entry of the Items array is
 * deserialized into a VatInvoiceItem. Failures at each stage come back as text in OCRInfo.Error
 * rather than as exceptions. VatDetialTrans maps item field names to resource-string titles.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Web.Configuration;

public class VatInvoiceOCRHelper : ESTencentApiBase
{
    public VatInvoiceOCRHelper(string SecretId, string SecretKey) : base(SecretId, SecretKey)
    {

    }
    /// <summary>
    /// Always returns an OCRInfo. The region is fixed to "ap-beijing". Error text from the encoding
    /// step or from the post is recognized by a marker substring and copied into Error, and the
    /// method returns without parsing.
    /// </summary>
    public OCRInfo ReadVatInvoiceOCR(string imgPath,bool isPdf=false, int pdfPageNumber = 1)
    {        
        OCRInfo OCRInfo = new OCRInfo();
        try
        {
            string imgBase64 = ImageToBase64(imgPath);
            if (imgBase64.Contains("ImageToBase64"))
            {
                OCRInfo.Error = imgBase64;
                return OCRInfo;
            }
            string TecentOcrResult = "";
            TecentOcrResult = VatInvoiceOCRPost("ap-beijing", imgBase64,isPdf, pdfPageNumber);
            if (TecentOcrResult.Contains("ErrorDesc"))
            {
                OCRInfo.Error = TecentOcrResult;
                return OCRInfo;
            }
            JObject JsonOCRResult = JsonConvert.DeserializeObject<JObject>(TecentOcrResult);
            // The useful payload sits under "Response"; an "Error" object inside it means the API
            // rejected the request.
            JObject JsonBody = JsonConvert.DeserializeObject<JObject>(JsonOCRResult["Response"].ToString());

            if (JsonBody["Error"] != null)//如果出错
            {
                JObject JsonError = JsonConvert.DeserializeObject<JObject>(JsonBody["Error"].ToString());
                OCRInfo.Error = "TencentOCR Error:" + JsonError["Message"].ToString();
                return OCRInfo;
            }
            // Header fields and Items are read only when VatInvoiceInfos is present; otherwise the
            // result carries neither data nor an error.
            if (JsonBody["VatInvoiceInfos"] != null)//如果返回值里含有文字框相关的值
            {
                JArray JsonTextDetections = JsonConvert.DeserializeObject<JArray>(JsonBody["VatInvoiceInfos"].ToString());
                JArray JsonItems = JsonConvert.DeserializeObject<JArray>(JsonBody["Items"].ToString());

                OCRInfo.RequestId = JsonBody["RequestId"].ToString();
                //处理OCR
                for (int j = 0; j < JsonTextDetections.Count(); j++)
                {
                    // Skips remarks, goods name, amount, tax rate, tax amount, spec, unit price,
                    // unit, quantity and the QR code, so Infos keeps only the remaining header
                    // names.
                    if (JsonTextDetections[j]["Name"].ToString() == "备注"
                        || JsonTextDetections[j]["Name"].ToString() == "货物或应税劳务、服务名称"
                        || JsonTextDetections[j]["Name"].ToString() == "金额"
                        || JsonTextDetections[j]["Name"].ToString() == "税率"
                        || JsonTextDetections[j]["Name"].ToString() == "税额"
                        || JsonTextDetections[j]["Name"].ToString() == "规格型号"
                        || JsonTextDetections[j]["Name"].ToString() == "单价"
                        || JsonTextDetections[j]["Name"].ToString() == "单位"
                        || JsonTextDetections[j]["Name"].ToString() == "数量"
                        || JsonTextDetections[j]["Name"].ToString() == "二维码")
                        continue;
                    OCRInfo.Infos.Add(JsonTextDetections[j]["Name"].ToString(), JsonTextDetections[j]["Value"].ToString());
                }
                for (int j = 0; j < JsonItems.Count(); j++)
                {
                    // Each array entry is deserialized on its own into a VatInvoiceItem.
                    OCRInfo.Items.Add(JsonConvert.DeserializeObject<VatInvoiceItem>(JsonItems[j].ToString()));
                }

            }
        }
        catch (Exception ex)
        {
            OCRInfo.Error = "ReadVatInvoiceOCR Error:" + ex.Message;
        }
        return OCRInfo;
    }

    /// <summary>
    /// Builds the JSON body by string concatenation, for example
    /// {"ImageBase64":"...","IsPdf":false,"PdfPageNumber":1}. isPdf is lowercased because
    /// bool.ToString gives "False", while JSON needs false. Returns the raw reply from the OCR
    /// endpoint.
    /// </summary>
    public string VatInvoiceOCRPost(string ap,string imgBase64,bool isPdf,int pdfPageNumber)
    {
        string url = "ocr";
        string Server = "ocr.tencentcloudapi.com";
        string Action = "VatInvoiceOCR";

        string PayLoad = "";

        PayLoad = "{\"ImageBase64\":\"" + imgBase64 +"\",\"IsPdf\":"+ isPdf.ToString().ToLower() + ",\"PdfPageNumber\":"+ pdfPageNumber+"}";
       
        PayLoad = ApiPost(Server, url, ap, Action, PayLoad);

        return PayLoad;
    }

    /// <summary>
    /// 行信息转换
    /// </summary>
    /// <param name="content"></param>
    /// <returns></returns>
    public static string VatDetialTrans(string content)
    {
        string title = "";

        // Maps an item field name such as "TaxRate" to its localized column title from the
        // resources. Any name not listed falls through and returns "".
        switch (content)
        {
            case "LineNo":
                title = ResourceExternal.LoadResString(86500, "");//序号              
                break;
            case "Name":
                title = ResourceExternal.LoadResString(86501, ""); //货物或应税劳务、服务名称                
                break;
            case "Spec":          
                title = ResourceExternal.LoadResString(86502, ""); //规格型号                
                break;
            case "Unit":               
                title = ResourceExternal.LoadResString(86503, ""); //单位              
                break;
            case "Quantity":             
                title = ResourceExternal.LoadResString(86504, ""); //数量              
                break;
            case "UnitPrice":              
                title = ResourceExternal.LoadResString(86505, ""); //单价                
                break;
            case "AmountWithoutTax":               
                title = ResourceExternal.LoadResString(86506, ""); //金额                
                break;
            case "TaxRate":               
                title = ResourceExternal.LoadResString(86507, ""); //税率               
                break;
            case "TaxAmount":               
                title = ResourceExternal.LoadResString(86508, ""); //税额                
                break;
        }

        return title;
    }
}
