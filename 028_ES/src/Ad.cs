/*
 * Holds one advertisement's data and turns a list of ads into a self-contained HTML carousel page.
 * ToViewHtml builds one slide per ad from a format template, HTML-encoding the text fields,
 * turning TitleStyle JSON into an inline style and turning Link into a JS-escaped onclick handler
 * through EscapeJsString. It then fills the page template's class, slide and width placeholders.
 * The first ad's View picks the layout and slide width for every slide. The embedded script places
 * slides by pixel offset and shifts them one slide width per step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net;
using Newtonsoft.Json;

/// <summary>
/// Plain mutable data with no validation; ToViewHtml checks only Link and TitleStyle for null or
/// empty, while Title, Img and Desc go straight to encoding.
/// </summary>
public class Ad
{
    /// <summary>
    /// Only the value 1 changes the output: it adds the full class, whose CSS hides the title and
    /// description and shows the image alone.
    /// </summary>
    private int _type;
    private string _title;
    /// <summary>
    /// Kept as raw JSON text and parsed only when a page is built, so a bad value surfaces in
    /// ToViewHtml, not when it is set.
    /// </summary>
    private string _titleStyle;
    /// <summary>
    /// Rendered with pre-wrap white space, so line breaks and runs of spaces in the text stay
    /// visible on the slide.
    /// </summary>
    private string _desc;
    /// <summary>
    /// Used as the img src after HTML encoding; when it is empty, the page's CSS hides the img
    /// element.
    /// </summary>
    private string _img;
    /// <summary>
    /// Opened in a new window when the slide is clicked; empty means the slide gets neither the
    /// handler nor the pointer-cursor link class.
    /// </summary>
    private string _link;
    /// <summary>
    /// Read only from the first ad in a list: 0 picks the 280-pixel win layout, and any other value
    /// picks the 640-pixel web layout.
    /// </summary>
    private int _view;

    public int Type
    {
        get { return _type; }
        set { _type = value; }
    }

    public string Title
    {
        get { return _title; }
        set { _title = value; }
    }

    public string TitleStyle
    {
        get { return _titleStyle; }
        set { _titleStyle = value; }
    }

    public string Desc
    {
        get { return _desc; }
        set { _desc = value; }
    }

    public string Img
    {
        get { return _img; }
        set { _img = value; }
    }

    public string Link
    {
        get { return _link; }
        set { _link = value; }
    }
    public int View
    {
        get { return _view; }
        set { _view = value; }
    }

    /// <summary>
    /// Returns s with each character that could close a quoted JS string, open or close markup, or
    /// break a line replaced by a backslash-u escape with four lowercase hex digits. Every other
    /// character is copied unchanged. A null s throws at s.Length, so the caller passes only
    /// non-empty text.
    /// </summary>
    private static string EscapeJsString(string s)
    {
        // The capacity is only a starting size; each escaped character adds six characters, so the
        // builder grows past it.
        var sb = new StringBuilder(s.Length);
        foreach (var c in s)
        {
            if (c == '\\' || c == '\'' || c == '"' || c == '<' || c == '>' || c == '&' || c < 0x20 || c == '\u2028' || c == '\u2029')
                sb.AppendFormat("\\u{0:x4}", (int)c);
            else
                sb.Append(c);
        }
        return sb.ToString();
    }

    /// <summary>
    /// Builds a complete standalone HTML page that shows the given ads as a carousel. The page's
    /// script moves one slide by w pixels every 3000 ms, pauses while the mouse is over it, and
    /// does nothing when there are fewer than two items.
    /// </summary>
    public static string ToViewHtml(List<Ad> list)
    {

        // The placeholders #CLS#, #ADS# and #W# are filled by plain text replacement below. The
        // script lays slides out in a row at offsets 0, w, 2w and so on, and parks the last one at
        // -w when there are more than two; three 280-pixel slides start at 0, 280 and -280. A
        // forward step first moves the slide at -w to the far right without animation, then shifts
        // every slide by -w, so 0, 280, -280 becomes -280, 0, 280 and the slide now at 0 becomes
        // active. IE 7 and 8 do the same with the left property instead of transform.
        string template = @"<!DOCTYPE html><html lang=""zh""><head><title></title>
<style> * {  margin: 0; padding: 0;  }
 .win .desc { width: 100% !important; padding: 5px; box-sizing: border-box; float: unset; height: unset; display: block; }
 .win .img { width: 100% !important; height: auto !important; padding-left:0px!important; }
 .item.full .img { width: 280px; height: 350px; overflow:hidden; }
 .img { overflow:hidden; }
 .carousel.web { width: 640px; height: 300px; }
 .carousel.web .carousel__container { height: 300px; }
 .web .img { float:left; }
 .web .desc { }
 .carousel { width: 280px; height: 350px; margin:auto; }
 .carousel__arrow { visibility: hidden; font-style:normal; font-weight:bolder; }
 .carousel:hover .carousel__arrow { visibility: visible; }
 .carousel__container { position: relative; height: 350px; }
 .carousel { position: relative; }
 .carousel--horizontal { overflow-x: hidden; }
 .el-container { display: -webkit-box; display: -ms-flexbox; display: flex; -webkit-box-orient: horizontal; -webkit-box-direction: normal; -ms-flex-direction: row; flex-direction: row; -webkit-box-flex: 1; -ms-flex: 1; flex: 1; -ms-flex-preferred-size: auto; flex-basis: auto; -webkit-box-sizing: border-box; box-sizing: border-box; min-width: 0px; }
 html, body { width: 100%; height: 100%; overflow: hidden; font-size: 14px; font-family: ""Microsof JhengHei"", ""Microsoft YaHei"", ""serif"", ""sans-serif""; }
 .carousel__arrow { border: none; outline: none; padding: 0; margin: 0; height: 36px; width: 36px; cursor: pointer; -webkit-transition: .3s; transition: .3s; border-radius: 50%; background-color: rgba(31, 45, 61, 0.11); color: #ffffff; position: absolute; top: 50%; z-index: 10; -webkit-transform: translateY(-50%); transform: translateY(-50%); text-align: center; font-size: 12px; }
 .carousel__arrow--left { left: 16px; }
 .carousel__arrow--right { right: 16px; }
 .carousel__arrow:hover { background-color: rgba(31, 45, 61, 0.23); }
 .carousel__item { position: absolute; top: 0px; left: 0px; width: 100%; height: 100%; display: inline-block; overflow: hidden; z-index: 0; }
 .carousel__item.is-active { z-index: 2; }
 .carousel__item.is-animating { -webkit-transition: -webkit-transform .4s ease-in-out; transition: -webkit-transform .4s ease-in-out; transition: transform .4s ease-in-out; transition: transform .4s ease-in-out, -webkit-transform .4s ease-in-out; }
 .carousel .item { height: 100%; }
 .carousel .item .title { display: block; line-height: 32px; font-size: 18px; padding-left: 10px; }
 .keepspace { white-space: pre-wrap !important; }
 .carousel .item .desc { line-height: 1.5em; font-size: 13px; float: right; width: 356px; height: 240px; margin-top: 15px; }
 .carousel .item .img { width: 240px; height: 240px; border: 1px solid gray; display: block; border: none; padding-left: 10px; }
 .carousel .item.full .title, .carousel .item.full .desc { display: none; }
 .carousel .item.full .img { position: absolute; top: 0px; padding-left: 0px; width: auto; height: auto; }
 .carousel__arrow i { cursor: pointer;  font-style:normal; font-weight:bolder; }
 .link { cursor: pointer; } 
 .item img[src=''] { display:none; } 
</style></head><body>
    <div class=""carousel #CLS# carousel--horizontal""> 
        <div class=""carousel__container"">
            <button class=""carousel__arrow carousel__arrow--left"" type=""button""><i class=""arrow-left"">&lt</i></button>
            <button class=""carousel__arrow carousel__arrow--right"" type=""button""><i class=""arrow-right"">&gt</i></button>
#ADS#
        </div>
    </div>
    <script>
        var stop = true;
        var timer = null;
        var w = #W#;
        // IE8 / IE7
        if (/MSIE 8.0/g.test(navigator.userAgent) || /MSIE 7.0/g.test(navigator.userAgent)) {
 
            var hasCls = function (el, clsName) {
                clsName = clsName.substring(1);
                var arr = el.className.split("" "");
                var cls = """";
                for (i = 0; i < arr.length; i++) {
                    if (arr[i] && arr[i] == clsName) return true;
                }
                return false;
            }
            var getbycls = function (cls, all) {
                if (all && document.querySelectorAll) return document.querySelectorAll(cls);
                if (!all && document.querySelector) return document.querySelector(cls);
                var list = [];
                var els = document.all;
                for (i = 0; i < els.length; i++) {
                    if (hasCls(els[i], cls)) {
                        if (!all) return els[i];
                        list.push(els[i])
                    }
                }
                return list;
            }
            var changePage = function (next, init) {
                var list = getbycls("".carousel__item"", true);
                if (list.length <= 1) return;
                if (init) {
                    var val = 0;
                    for (var i = 0; i < list.length; i++) {
                        var it = list[i];
                        if (i == list.length - 1 && list.length > 2) val = -w;
                        it.style[""left""] = """" + val + ""px"";
                        val += w;
                    }
                    return;
                }
                for (var i = 0; i < list.length; i++) {
                    var it = list[i];
                    var val = parseInt(it.style[""left""].replace(""px"",""""));
                    if (next) {
                        if (val == -w)   it.style[""left""] = (list.length - 1) * w + ""px"";
                        
                    } else {
                        if (val == w * (list.length - 1)) it.style[""left""] = -w + ""px"";
                    }
                }
                setTimeout(function () {
                    for (var i = 0; i < list.length; i++) {
                        var it = list[i];
                        var val = parseInt(it.style[""left""].replace(""px"", """"));
                        val = val - (next ? w : -w);
                        it.style[""left""] = val + ""px"";
                    }
                }, 0);
            };
            changePage(false, true);
            var func = function () {
                changePage(true);
                timer = setTimeout(func, 3000);
            };
            var el = getbycls("".carousel"");
            el.onmouseover = function () {
                stop = true;
                clearTimeout(timer);
            };
            el.onmouseout = function () {
                stop = false;
                timer = setTimeout(func, 3000);
            };
            getbycls("".carousel__arrow--left"").onclick = function () {
                changePage(false)
            };
            getbycls("".carousel__arrow--right"").onclick = function () {
                changePage(true)
            };

        }else{

            var changePage = function (next, init) {
                var list = document.querySelectorAll("".carousel__item"");
                if (list.length <= 1) return;
                if (init) {
                    var val = 0;
                    for (var i = 0; i < list.length; i++) {
                        var it = list[i];
                        if (i == list.length - 1 && list.length > 2) val = -w;
                        it.style[""transform""] = ""translateX("" + val + ""px) scale(1)"";
                        val += w;
                    }
                    return;
                }
                for (var i = 0; i < list.length; i++) {
                    var it = list[i];
                    var val = parseInt(/translateX\(((-)?\d+)px\)/.exec(it.style[""transform""])[1]);
                    if (next) {
                        if (val == -w) {
                            it.classList.remove(""is-animating"");
                            it.style[""transform""] = ""translateX("" + ((list.length - 1) * w) + ""px) scale(1)"";
                        }
                    } else {
                        if (val == w * (list.length - 1)) {
                            it.classList.remove(""is-animating"");
                            it.style[""transform""] = ""translateX("" + (-w) + ""px) scale(1)"";
                        }
                    }
                }
                setTimeout(function () {
                    for (var i = 0; i < list.length; i++) {
                        var it = list[i];
                        it.classList.remove(""is-active"");
                        it.classList.remove(""is-animating"");
                        var val = parseInt(/translateX\(((-)?\d+)px\)/.exec(it.style[""transform""])[1]);
                        val = val - (next ? w : -w);
                        if (val == 0) { it.classList.add(""is-active""); it.classList.add(""is-animating""); }
                        if (val == (next ? -w : w)) it.classList.add(""is-animating"");
                        it.style[""transform""] = ""translateX("" + val + ""px) scale(1)"";
                    }
                }, 0);
            };
            changePage(false, true);
            var func = function () {
                changePage(true);
                timer = setTimeout(func, 3000);
            };
            timer = setTimeout(func, 3000);
            var el = document.querySelector("".carousel"");
            el.addEventListener(""mouseover"", function () {
                stop = true;
                clearTimeout(timer);
            });
            el.addEventListener(""mouseout"", function () {
                stop = false;
                timer = setTimeout(func, 3000);
            });
            document.querySelector("".carousel__arrow--left"").addEventListener(""click"", function () {
                changePage(false)
            });
            document.querySelector("".carousel__arrow--right"").addEventListener(""click"", function () {
                changePage(true)
            });
        }
    </script>
</body>
</html>";
        // Format slots: 0 title, 1 image source, 2 description, 3 "full" for type 1, 4 onclick
        // attribute, 5 "link" class when clickable, 6 title style attribute. Any brace added to
        // this markup must be doubled for string.Format.
        string adTemlate = @"<div class=""carousel__item {5}"" {4}>
    <div class=""item {3}"">
        <span class=""title"" {6}>{0}</span><span class=""img""><img src=""{1}""></span>
        <span class=""desc keepspace"">{2}</span>
    </div>
</div>";
        // Collects one slide per ad, in list order; the slide order is the order the carousel
        // cycles through.
        var sbAds = new System.Text.StringBuilder();
        // A null list throws a NullReferenceException at the Count check below.
        var cls = "win";
        // Only the first ad's View decides the layout for the whole page; an empty list falls back
        // to "win".
        if (list.Count > 0)
        {
            cls = list[0].View == 0 ? "win" : "web";
        }
        // The slide width must match the carousel width in the CSS for each layout: 640 for
        // .carousel.web; 280 for the default .carousel used by "win".
        var w = cls == "win" ? 280 : 640;
        // For an empty list nothing is appended, so the container holds only its two arrow
        // buttons.
        foreach (var ad in list)
        {
            // Stays empty when Link is null or empty, which also leaves slot 5 without the link
            // class.
            var link = "";
            if (!string.IsNullOrEmpty(ad.Link))
            {
                // The link is JS-escaped first and then HTML-encoded, because it sits inside a JS
                // string that is itself inside an onclick attribute.
                link = string.Format("onclick=\"javascript:window.open('{0}')\"", WebUtility.HtmlEncode(EscapeJsString(ad.Link)));
            }
            // Stays empty unless TitleStyle is non-empty and parses to a non-null dictionary.
            var stl = "";
            if (!string.IsNullOrEmpty(ad.TitleStyle))
            {
                // TitleStyle must be a flat JSON object of string values, such as {"color":"red"};
                // malformed JSON throws out of this method, and the JSON literal null gives a null
                // dictionary, which is skipped.
                Dictionary<string, string> dict = JsonConvert.DeserializeObject<Dictionary<string, string>>(ad.TitleStyle);
                // A null value still produces an entry: string.Format writes it as empty text,
                // giving key:; with nothing after the colon.
                if (dict != null)
                {
                    // Example: {"color":"red","font-size":"20px"} becomes
                    // color:red;font-size:20px; before HTML encoding.
                    var s = string.Join("", dict.Select(it => string.Format("{0}:{1};", it.Key, it.Value)).ToArray());
                    // HTML encoding keeps a key or value that contains a double quote from ending
                    // the style attribute early.
                    stl = string.Format("style=\"{0}\"", WebUtility.HtmlEncode(s));
                }
            }
            // Title, image source and description are encoded here, while the onclick and style
            // attributes arrive already built and encoded; only Type 1 maps to full, and every
            // other value leaves slot 3 empty.
            sbAds.AppendLine(string.Format(adTemlate,
                WebUtility.HtmlEncode(ad.Title),
                WebUtility.HtmlEncode(ad.Img),
                WebUtility.HtmlEncode(ad.Desc), ad.Type == 1 ? "full" : "", link, string.IsNullOrEmpty(link) ? "" : "link", stl));
        }
        // #ADS# is replaced first, so a literal #W# or #CLS# in encoded ad text would also be
        // replaced by the later calls.
        string html = template.Replace("#ADS#", sbAds.ToString()).Replace("#W#", w.ToString()).Replace("#CLS#", cls);
        // Each call builds a fresh page from its list alone; no state is kept between calls.
        return html;

    }

}
