/*
 * Static string helpers that keep no shared state: byte-length counting and truncation, encoding
 * and full-width-to-half-width conversion, regex replace and match, a first-letter lookup for
 * Chinese characters, HTML and URL stripping, SQL IN-list building, splitting text into string or
 * int arrays, and several escaping filters. Each public method stands on its own and can be called
 * in any order. The only internal chains are SubStringByBytes calling GetByteLength,
 * ConvertDbcToSbcString calling ConvertDbcToSbcChar once per character, GetFirstCharPY calling
 * GetIndexString, the one-encoding ConvertEncoding delegating to the two-encoding overload, and
 * SplitString2IntArray feeding SplitString2StringArray into StringArray2IntArray. Many methods
 * pass null, empty or whitespace-only text straight back or return an empty string, but several
 * throw on null instead, so check each method's guard before passing null.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
namespace MiviBex.Common { 		
	/// <summary>
    /// 字符串操作类
    /// </summary>
    public class StringHelper
    {

        #region 字符串字节处理(获取字节大小,按字节长度截取字符串)

        /// <summary>
        /// 获取字符串子节数
        /// </summary>
        /// <param name="s">字符串</param>
        /// <returns>子节数</returns>
        public static int GetByteLength(string s)
        {
            // Whitespace-only text also counts as 0 bytes, not just null or empty text.
            if (string.IsNullOrWhiteSpace(s))
            {
                return 0;
            }
            // The count uses the process's default encoding, so the same text can measure
            // differently on different runtimes or machine settings.
            return Encoding.Default.GetByteCount(s);
        }

        /// <summary>
        /// 安全的截取字符串
        /// </summary>
        /// <param name="s">原始字符串</param>
        /// <param name="length">截取后的长度</param>
        /// <param name="needEndDot">是否需要用"..."表示未截取完毕</param>
        /// <returns>截取结果字符串</returns>
        public static string SafeSubString(string s, int length, bool needEndDot = false)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                return s;
            }
            // Length is counted in UTF-16 chars. Text that already fits comes back untouched, and
            // no dots are added to it.
            if (s.Length <= length)
            {
                return s;
            }
            // A negative length makes Substring throw. Example: "abcdef" with length 4 and
            // needEndDot true gives "abcd..".
            string sResult = s.Substring(0, length);
            if (needEndDot)
            {
                sResult += "..";
            }
            return sResult;
        }

        /// <summary>
        /// 安全的截取字符串
        /// </summary>
        /// <param name="s">原始字符串</param>
        /// <param name="bytes">截取后的子节</param>
        /// <param name="needEndDot">是否需要用"..."表示未截取完毕</param>
        /// <returns>截取结果字符串</returns>
        public static string SubStringByBytes(string s, int bytes, bool needEndDot = false)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                return s;
            }
            string strNew = string.Empty;
            // This early exit measures with GetByteLength and the default encoding, while the loop
            // below uses its own count of 1 or 2 per char, so the two measures can disagree for
            // non-ASCII text.
            if (GetByteLength(s) <= bytes)
            {
                return s;
            }
            int iByte = 0;
            char[] carr = s.ToCharArray();

            //转换成数组 
            for (int i = 0; i < carr.Length && iByte < bytes; i++)
            {
                // Any char above 127 costs 2 units and ASCII costs 1.
                if (carr[i] > 127)
                {
                    strNew += carr[i];
                    iByte += 2;
                }
                else
                {
                    strNew += carr[i];
                    iByte++;
                }
            }
            // Dots are only reached when truncation happened, because text that fit was returned
            // earlier.
            if (needEndDot)
            {
                strNew += "..";
            }
            return strNew;
        }

        /// <summary>
        /// 转换编码(如UTF-8,GB2312等)
        /// </summary>
        /// <param name="dstEncoding">目标编码</param>
        /// <param name="s">原始编码字符串</param>
        /// <returns>转换后编码字符串</returns>
        public static string ConvertEncoding(Encoding dstEncoding, String s)
        {
            // The process default encoding is taken as the source encoding.
            return ConvertEncoding(Encoding.Default, dstEncoding, s);
        }

        /// <summary>
        /// 转换编码
        /// </summary>
        /// <param name="srcEncoding">原始编码</param>
        /// <param name="dstEncoding">目标编码</param>
        /// <param name="s">原始编码字符串</param>
        /// <returns>转换后编码字符串</returns>
        public static string ConvertEncoding(Encoding srcEncoding, Encoding dstEncoding, String s)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                return s;
            }
            // The text is encoded with the default encoding, the bytes are converted from
            // srcEncoding to dstEncoding, and the result is decoded with the default encoding
            // again.
            byte[] bytes = Encoding.Default.GetBytes(s);
            bytes = Encoding.Convert(srcEncoding, dstEncoding, bytes);
            return Encoding.Default.GetString(bytes);
        }

        /// <summary>
        ///  字符半角化(全角转半角)
        /// </summary>
        /// <param name="s">原始字符串</param>
        /// <returns>转换后半角字符串</returns>
        public static string ConvertDbcToSbcString(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                return s;
            }
            // Each char is converted on its own and appended, so the output always has the same
            // length as the input.
            StringBuilder retStr = new StringBuilder();
            char[] chArray = s.ToCharArray();
            for (int i = 0; i < chArray.Length; i++)
            {
                retStr.Append(ConvertDbcToSbcChar(chArray[i]));
            }
            return retStr.ToString();
        }

        /// <summary>
        /// 转换全角至半角字符
        /// </summary>
        /// <param name="b">原始全角字符</param>
        /// <returns>半角字符</returns>
        private static char ConvertDbcToSbcChar(char b)
        {
            // Encoding.Unicode is UTF-16 little-endian, so byte 0 is the low byte and byte 1 the
            // high byte. iResult rebuilds the code unit: '！' gives bytes 0x01 and 0xFF, so
            // 255*256+1 = 65281.
            byte[] charByte = Encoding.Unicode.GetBytes(b.ToString());
            int bH = Convert.ToInt32(charByte[1]);
            int bL = Convert.ToInt32(charByte[0]);
            int iResult = bH * 256 + bL;
            // 转换
            if (iResult >= 65281 && iResult <= 65374) // 全角与半角相差（65280-32）＝65248；
            {
                // Example: 65281 - 65248 = 33, which is '!'. The top of the range, 65374, maps to
                // 126.
                int ibase = iResult - 65248;
                byte bbase = Convert.ToByte(ibase);
                charByte[0] = bbase;
                charByte[1] = 0;
            }
            else if (iResult == 12288)
            {
                // Code unit 12288 becomes a plain space, 32.
                int ibase = 32;
                byte bbase = Convert.ToByte(ibase);
                charByte[0] = bbase;
                charByte[1] = 0;
            }
            else
            {
                // Any other char is returned as it is, without re-encoding.
                return b;
            }
            // Decoding the two rewritten bytes gives a one-char string, which Convert.ToChar turns
            // back into a char.
            string strNew = Encoding.Unicode.GetString(charByte);
            return Convert.ToChar(strNew);
        }

        #endregion

        #region 字符串正则处理(替换,匹配)

        /// <summary>
        /// 替换字符串
        /// </summary>
        /// <param name="s">原始字符串</param>
        /// <param name="regExp">正则表达式</param>
        /// <param name="replacement">要替换的字符</param>
        /// <param name="ignoreCase">是否忽略大小写</param>
        /// <returns>结果字符串</returns>
        public static string Replace(string s, string regExp, string replacement, bool ignoreCase)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                return s;
            }
            Regex reg = null;
            // A new Regex is built on every call. An invalid pattern throws ArgumentException
            // here.
            if (ignoreCase)
            {
                reg = new Regex(regExp, RegexOptions.IgnoreCase);
            }
            else
            {
                reg = new Regex(regExp);
            }
            // Regex.Replace interprets $-style group references in replacement, so a literal $
            // must be written as $$.
            return reg.Replace(s, replacement);
        }

        /// <summary>
        /// 判断某个字符是否与正则表达式匹配
        /// </summary>
        /// <param name="s">字符串</param>
        /// <param name="regExp">正则表达式</param>
        /// <returns>是否匹配</returns>
        public static bool IsMatch(string s, string regExp)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                // Blank input reports a match whatever the pattern is, so a caller that validates
                // with this method treats empty input as valid.
                return true;
            }
            // The pattern is not anchored by this method. IsMatch succeeds on a match anywhere
            // unless regExp itself uses ^ and $.
            Regex reg = new Regex(regExp);
            return reg.IsMatch(s);
        }

        #endregion

        #region 字符串拼音,转字节

        /// <summary>
        /// 获取单个字符的拼音
        /// </summary>
        /// <param name="s">字符(必须为GB2312中的字符)</param>
        /// <returns>单个字符的拼音</returns>
        public static string GetFirstCharPY(string s)
        {
            // Only the first char is considered. Null or empty s throws here.
            s = s.Substring(0, 1);
            // Chars below 256 are returned unchanged, so "abc" gives "a".
            if (Convert.ToChar(s) >= Convert.ToInt32(0) && Convert.ToChar(s) < Convert.ToInt32(256))
            {
                return s;
            }
            else
            {
                Byte[] bytes = Encoding.Unicode.GetBytes(s);
                Byte[] gb = Encoding.Convert(Encoding.Unicode, Encoding.GetEncoding("gb2312"), bytes);
                // 160 is subtracted from each of the two GB2312 bytes, and the second result is
                // padded to two digits and appended to the first. Bytes 176 and 161 give "16" +
                // "01" = 1601.
                return GetIndexString(Convert.ToInt32((Convert.ToInt16(gb[0]) - 160).ToString() + string.Format("{0:00}", (Convert.ToInt16(gb[1]) - 160))));
            }
        }

        /// <summary>
        /// 编码转成对应拼音首字母
        /// </summary>
        /// <param name="i">编码</param>
        /// <returns>编码对应的字符串</returns>
        private static string GetIndexString(int i)
        {
            // The ranges are contiguous and tested in order, each sending a slice of the
            // four-digit number to one letter. No branch returns I, U or V.
            if (i >= 1601 && i < 1637)
                return "A";
            if (i >= 1637 && i < 1833)
                return "B";
            if (i >= 1833 && i < 2078)
                return "C";
            if (i >= 2078 && i < 2274)
                return "D";
            if (i >= 2274 && i < 2302)
                return "E";
            if (i >= 2302 && i < 2433)
                return "F";
            if (i >= 2433 && i < 2594)
                return "G";
            if (i >= 2594 && i < 2787)
                return "H";
            if (i >= 2787 && i < 3106)
                return "J";
            if (i >= 3106 && i < 3212)
                return "K";
            if (i >= 3212 && i < 3472)
                return "L";
            if (i >= 3472 && i < 3635)
                return "M";
            if (i >= 3635 && i < 3722)
                return "N";
            if (i >= 3722 && i < 3730)
                return "O";
            if (i >= 3730 && i < 3858)
                return "P";
            if (i >= 3858 && i < 4027)
                return "Q";
            if (i >= 4027 && i < 4086)
                return "R";
            if (i >= 4086 && i < 4390)
                return "S";
            if (i >= 4390 && i < 4558)
                return "T";
            if (i >= 4558 && i < 4684)
                return "W";
            if (i >= 4684 && i < 4925)
                return "X";
            if (i >= 4925 && i < 5249)
                return "Y";
            // This upper bound is inclusive, unlike the other ranges. Numbers 5590 to 5600 fall
            // through to the "*" result.
            if (i >= 5249 && i <= 5589)
                return "Z";

            // Numbers in this band are not mapped by range. Instead, the char at a computed
            // position in CodeStr is returned.
            if (i >= 5601 && i <= 8794)
            {
                string CodeStr = "一乙二十丁厂七卜八人入儿匕几九刁了刀力乃刃又三于干亏士工土才寸下大丈与万上小口山巾千乞川亿个勺久凡及夕丸么广亡门丫女刃马乡丰王井开夫天无元专云扎艺木五支厅不太犬区历尤友匹车巨牙屯比互切瓦止少日中冈贝内水见午牛手毛气升长仁什片仆化仇币仍仅斤爪反介父从今凶分乏公仓月氏勿欠风丹匀乌勾凤六文亢方火为斗忆订计户认心尺引丑巴孔队办以允予劝双书幻玉刊示末未击打巧正扑扒功扔去甘世古节本术可丙左厉右石布龙平灭轧东卡北占业旧帅归且旦目叶甲申叮电号田由只史兄叼叫另叨叹四生失禾丘付仗代仙们仪白仔他斥瓜乎丛令用甩印乐句匆冬包饥主市立闪兰半汁汇头汉宁穴它讨写让礼训必议讯记永司尼民出辽奶奴加召皮边发孕圣对台矛纠母幼丝六式迂刑动扛寺吉扣考托老执巩圾扩扫地扬场耳共芒亚芝朽朴机权过臣再协西压厌在有百存而页匠夸夺灰达列死成夹轨邪划迈毕至此贞师尘尖劣光当早吁吐吓虫曲团同吊吃因吸吗屿帆岁回岂刚则肉网年朱先丢舌竹迁乔伟传乒乓休伍伏优伐延件任伤价份华仰仿伙伪自旨向臼嗝似后行舟全会杀合兆企众爷伞创肌朵杂危旬旨负各名多争色壮冲冰庄庆亦刘齐交次衣产决充妄闭问闯羊并关米灯州汗污江池汤忙兴宇守宅字安讲军讶许讳论农讽设访寻那迅尽导异孙阵阳收阶阴防奸如妇妃好她妈妁戏羽观欢买红纤级约纪驰巡寿弄麦玖形进戒吞远违运扶抚坛技坏扰拒找批扯址走抄贡汞攻赤折抓扮抢孝均抛投坟抗坑坊抖护壳志扭块声把报却劫芽花芹芬芳苍严芦劳克苏杆杠杜材村杞杉杏极李杨求甫匣更束吾豆两酉丽考还歼来矶尨师尧尬尨尝时帐幸幻么广亢‘‘∏两’’㏄刎抎忆亡忘忆忙犯判卣卮吽叱吶吻呐吼吮吩吸坌岛岔岌囱囤却攻告我利秀私秃秆每兵估何伸伺佐佑但伯佛低你佃伴伶皂皿孟孤狂狄犹狈余坐谷含岗肝肛肚肠肘肖肝肚邻邙汪沐沁沆汹沅沛汪那迕尨尬旯苎芭苞苟苗茂苹苦苑范直茁矿况刹尨彷彷忧忱忸忮忽忿怀怂怃闷灶灸灼灾灿炉沜爬爸版牧物乖乳乞狄狁肯肺肢肤肩服肮沴沧沨沫沪沩坌氓采觅乱肽肾肿胀胁朋朊昔昕昧昙旺显是昨忍忧更杓松枝枢杯采支枚枕柬果枘析枨杪杳杭枋枭某柜杲枚果枇枥杼枉枙玫非奉犹彻迪迫迭迨迦迩爬爷爸朋须崭披废肥股肪肫肮肱肾胂胆胃胄胆肢肤服肯肺胀胁朋朊昔昕昧昙旺昨忍忧更杓松枝枢杯采支枚枕柬果枘析枨杪杳枋枭某柜杲枚果枇枥杼枉枙枙枕枕枨枨杨辑些奂奄奔妹姐姑姓娘婆娶侍佤佩依卑佣佟昂玫非玩杭妻妾卷炒炊观伞佼侄佯佬供亚侠侣侥具兵典养兼剂单亳亶亲侈侑侄侩侪侧侨侏垢劵点哈哇咸咚哼哺咳哩钟炬铁告我佣佩侨供侦咖咚咕虚勇盾炭炭剡免逃届臭釜钒钡钠钩钟钟钝钞扁狮狰狱狲狳啡哚狁砂砂泼泻泳泱泸泵泗法泚泫沽姓虎逊砬冱功贡券卷刹郑劵卲卲翁虐虏虐唤哿哿哥哝唏唇唆哻哺哽唁哼哼唉唉咻咻垄垅垂垛挟奖恼恻恙绒绔绌绉绊绋绅绘给聋耷耽职肆肄肂肇肽胛肫胫胤胪胩朐胎胡氩氨刜刪刪刿炮炫烀炸姹姝姗姘姚姜姆姚姜姆娈姨姻姰姱姬奕亮俱保侮便俏俐俑俗俚俚俚俚俚洛俞俾俾俾信亭亮亯亰哀亲亳亶亹亽亾亿兌兑兒兔兕兗冤儿诽非扉俳俱将奖绪泽幺鼻皂姿洁查洽骨可痛匐匍匏匕匙歪矶后玲冬赤赳冲殷殷阿陆贺品建耻耽怠勉勋员哉贵耿能假韭音淡穷阶躬借俱倡倡盏畜敛留鸠转恼狂陈陈降条乘炫烀烃姹励恐泰矣奚鑫荣莹怜贸既既章笼筑筑签简简该还欧殴殷聂区郎离侧唯偏偏偏偿售严敛败额娥菊曾曾谏屠常野粘彩脆脏脚脖脯猛猜猖猡猕" +
                    "猗麸庶清淋渋渌渐淀涟淅淆涣混淋淌淌淇淋淞渴混汤淹淳淅涮涮涮泪涿涂涎涉淦淤涤润涧涨涮涸涯涌涝涠涡涣涩涪涧涨涩添涣涂涂涎涸涩渭润润洁涵涵涞涟涟涟溅溅瑙玺珑珏玻珐珉珈珊珉珍珙珏珑琭琦琦琥琨珩珧珞珠珠珣戋卦挂鸽诡诡哇哇圭桂桄桅涅涅涅涅涕涫涪涫涿涒涛涕涊涯涷涅涤涟涟涟涟涟涟涟涞涑涟涿淞涮涞涒涟涞涷涞涞涒涿淸涞涶涴涞涿涟涟涟涟涟涟涟涟涟涟涟涑涒涫涞涿涞涿涫涞涞涞涷涷涴涷涞淤淤淤淤淤淤淤淤淤淤淤淤淤淤淤淤淤淤淤淤涤涤涤涤涤涤涤涤涤涤涤涤涤涤涤涤涤瑞瑜瑕瑗瑱琏琪琛琣琦琖琚玮琅瑚珺琎璀瑾璨琳瑶琚瑟瑰瑛瑭瑶瑾璜瑷璎枧枭枰桧柰棂泵桄梆栾桷椤梃栱栲栳棂桁桂梏梯桫桉桔桠桡桤梢梓梆桓梧棚桎梗栖氨铉铄铈酚氧氦氡氢氤氨氩氪氮耜耖耙耠据捅挨埃捡挑矜挒挖振捅挥捋挼捐挺捆挂捁捍挚捎挺捡掺揎揠揄捶据掭掮捺捯捽捺掎措捼挩捺捼掊捿掾掯捱掴掼卿郝唢唼胥啐逗哪圊戗捩望焚锌锁锃锄锅锆锇锈锂锋锊锏链锌锋锊锇锒锂铆铒铆铒铆铒铒铆铄铆铒铒铆铄铆铒铆铆铆铒铆铆铆铄铆铄铆铒铒铒铆铒铒铆铒铆铒铆铒铆铒铆铄铄铆铄铆铒铆铒铆铒铄铒铒铒铆铒铒铒铒铆铆铆铒铒铱铱锔锔锔锔辍辔辄焊焕毡淀唐焘焙焐箴缝缎辑辏诵缌绲魇鲰觍皱飒朗闶" +
                    "飑恕娆烦烧烩弯牵峦梁隼惜晚皖宵情婪啦屁屐屏栋栌栉栎栏峯栅栈键氢笆笃笊筋笏辩棘没奚揿揽裁据团圃畅竭链敞售啵郸联率啷厢兢冢铡旋竖衅望唬谨尜桀娩逛珰菜兹畔匦眚粗总偬毖逆祟焖眯烟粝椁雀殁需烹痱竟望羞寝惹鹅谆馆著痨痢羔堕酝崖尝馋敏阅阆羚设迷脍废智斮尝毵敞棋弒干》";
                // The first two digits minus 56, times 94, plus the last two digits, gives a
                // 1-based position. 5601 gives 0*94+1 = 1, the first char, and 5701 gives 1*94+1 =
                // 95.
                int x = (Convert.ToInt16(i.ToString().Substring(0, 2)) - 56) * 94 + Convert.ToInt16(i.ToString().Substring(i.ToString().Length - 2, 2));
                // Subtracting 1 converts the 1-based position to a 0-based index.
                return CodeStr.Substring(x - 1, 1);
            }
            // Anything outside every range, including numbers below 1601, yields "*".
            return "*";

        }

        #endregion

        #region 正则字符串清理(去除HTML,部分标签)

        /// <summary>
        /// 去除字符串中的所有Html脚本标签
        /// </summary>
        /// <param name="s">原字符串</param>
        /// <returns>去掉Html标签后的字符串</returns>
        public static string RemoveHtmlTag(string s)
        {
            // Every ASCII space and every CRLF pair is removed before the tags, so words run
            // together: "<p>a b</p>" becomes "ab". A lone \n stays. The (?is) flags let a tag span
            // lines and match in any case. Blank input returns "" rather than null.
            if (string.IsNullOrWhiteSpace(s))
            {
                return "";
            }
            //去除空格
            s = s.Replace(" ", "");
            //去除回车
            s = s.Replace("\r\n", "");
            // 替换所有的标签为""
            return Regex.Replace(s, "(?is)<.*?>", "");
        }

        /// <summary>
        /// 去掉价格末尾不必要的0
        /// </summary>
        public static string TrimEndZeroForPrice(string price)
        {
            // The loop only runs when a dot sits after position 0. "12.500" becomes "12.5",
            // "12.00" becomes "12.", and "100" and ".50" stay as they are. Null price throws.
            while (price.EndsWith("0") && price.IndexOf(".") > 0)
            {
                price = price.TrimEnd('0');
            }
            // A dot left dangling after all decimals were trimmed is dropped, so "12." becomes
            // "12".
            if (price.EndsWith("."))
            {
                price = price.Substring(0, price.Length - 1);
            }
            return price;
        }

        /// <summary>
        /// 获得纯粹的URL
        /// </summary>
        /// <param name="source">原始URL</param>
        /// <param name="decode">是否需要解码</param>
        /// <param name="onlyScript">是否只是Script</param>
        /// <returns>过滤掉恶意代码的URL</returns>
        public static string URLFilter(string source, bool decode, bool onlyScript = true)
        {
            // Blank input returns "" rather than the input.
            if (string.IsNullOrWhiteSpace(source))
            {
                return "";
            }
            var tem = source;
            if (decode)
            {
                // Decoding first lets the filters see encoded markup such as %3Cscript.
                tem = HttpUtility.UrlDecode(source);
            }
            var match = "";

            // An href match runs from href= up to the first >, double quote or single quote.
            var regexHref = new Regex("href=[\"]?[^>\"\']+", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            var regexJS = new Regex("javascript:", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            // Without Singleline, . does not cross a newline, so this pattern only removes a
            // script block whose opening tag, content and closing tag sit on one line.
            var regexScript = new Regex(@"(<script[^>]*?>.*?)</script>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            var regexIframe = new Regex(@"(<iframe[^>]*?>.*?)</iframe>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            var regexObject = new Regex(@"(<object[^>]*?>.*?)</object>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            // Whole blocks are removed first, in the order script, iframe, object.
            tem = regexScript.Replace(tem, "");
            tem = regexIframe.Replace(tem, "");
            tem = regexObject.Replace(tem, "");

            // NextMatch keeps walking the string the first Match call saw, so later matches in
            // this loop come from the text before any replacement in it.
            Match m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexScript.Match(match).Success)
                {
                    match = regexScript.Replace(match, "");
                    // string.Replace swaps every identical occurrence of the matched text in tem,
                    // not only the one at this position.
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }
            // Each pass runs a new Match over tem as changed by the passes before it.
            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexJS.Match(match).Success)
                {
                    // Only the "javascript:" text is removed and the rest of the href value stays,
                    // so href="javascript:x becomes href="x.
                    match = regexJS.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }
            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexIframe.Match(match).Success)
                {
                    match = regexIframe.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }
            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexObject.Match(match).Success)
                {
                    match = regexObject.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }

            // With onlyScript false, three broader removals follow.
            if (!onlyScript)
            {
                if (regexHref.IsMatch(tem))
                {
                    // Removes every href= together with its value, up to a quote or >.
                    tem = regexHref.Replace(tem, "");
                }
                // Whitespace is allowed around the colon, but this regex has no IgnoreCase, so it
                // only matches lowercase "javascript".
                var regex2 = new Regex(@"\s*javascript\s*:");
                if (regex2.IsMatch(tem))
                {
                    tem = regex2.Replace(tem, "");
                }
                // Removes text starting at href, src or any on-prefixed word, through the shortest
                // run that ends before > or before whitespace not followed by href, src, on…,
                // style, width or height.
                var regex3 = new Regex(@"(href|on\w+|src)[\s\S]*?(?=>|\s(?!(href|on\w+|src|style|width|height)))");
                if (regex3.IsMatch(tem))
                {
                    tem = regex3.Replace(tem, "");
                }
            }
            return tem;

        }
        #endregion

        #region 其它

        /// <summary>
        /// 从文本内容中找出某个Tag对应的值
        /// </summary>
        /// <param name="sContent">完整的文本内容</param>
        /// <param name="sTagName">需要查找的TagName</param>
        /// <returns>找到的值(未找到时为空字符串)</returns>
        public static string GetTagValue(string sContent, string sTagName)
        {
            // Returns "" when either argument is null or either tag is missing.
            String sValue = "";
            if (sContent != null && sTagName != null)
            {
                String sTag = "<" + sTagName + ">";
                // The search takes the first opening tag and the first closing tag anywhere in the
                // text, so repeated tags yield only the text up to the first closing tag.
                int iBeginTagIndex = sContent.IndexOf(sTag);
                if (iBeginTagIndex >= 0)
                {
                    sTag = "</" + sTagName + ">";
                    int iEndTagIndex = sContent.IndexOf(sTag);
                    if (iEndTagIndex >= 0)
                    {
                        // Adding 2 skips the '<' and '>' around the name: "<a>x</a>" gives begin
                        // 0, end 4, start 3 and value "x". The closing tag must come after the
                        // opening one, otherwise Substring gets a negative length and throws.
                        int iBeginIndex = iBeginTagIndex + sTagName.Length + 2;
                        sValue = sContent.Substring(iBeginIndex, iEndTagIndex - iBeginIndex);
                    }
                }
            }
            return sValue;
        }
        #endregion

        #region StringArray2SqlInString
        /// <summary>
        /// 把一个StringArray拼装成一个SqlInStr
        /// </summary>
        /// <param name="sArray">StringArray</param>
        /// <returns>SqlInStr</returns>
        public static string StringArray2SqlInInt(string[] sArray)
        {
            // 256 is only the starting capacity; the builder grows as needed.
            StringBuilder buffer = new StringBuilder(256);
            if (sArray == null)
            {
                return buffer.ToString();
            }
            int len = sArray.Length;
            for (int i = 0; i < len; i++)
            {
                // The parsed value is discarded. The call checks each element: a non-integer
                // string throws FormatException and a null element throws NullReferenceException,
                // so only integer text reaches the list.
                System.Convert.ToInt32(sArray[i].ToString().Trim());
                if (i == 0)
                {
                    // The original untrimmed element is appended, so {"1"," 2"} gives " (1, 2) ".
                    buffer.Append(" (").Append(sArray[i]);
                }
                else
                {
                    buffer.Append(",").Append(sArray[i]);
                }
            }
            // The closing part is always appended, so an empty array yields ") ", while null
            // yields "".
            buffer.Append(") ");
            return buffer.ToString();
        }

        /// <summary>
        /// 把一个IntArray拼装成一个SqlInStr
        /// </summary>
        /// <param name="sArray">IntArray</param>
        /// <returns>SqlInStr</returns>
        public static string StringArray2SqlInInt(int[] sArray)
        {
            StringBuilder buffer = new StringBuilder(256);
            if (sArray == null)
            {
                return buffer.ToString();
            }
            int len = sArray.Length;
            for (int i = 0; i < len; i++)
            {
                // Parsing an int's own string always succeeds, so this line never throws.
                System.Convert.ToInt32(sArray[i].ToString().Trim());
                if (i == 0)
                {
                    buffer.Append(" (").Append(sArray[i].ToString());
                }
                else
                {
                    buffer.Append(",").Append(sArray[i].ToString());
                }
            }
            buffer.Append(") ");
            return buffer.ToString();
        }

        /// <summary>
        /// 把一个StringArray拼装成一个SqlInStr
        /// </summary>
        /// <param name="sArray">StringArray</param>
        /// <returns>SqlInStr</returns>
        public static string StringArray2SqlInInt(ArrayList sArray)
        {
            StringBuilder buffer = new StringBuilder(256);
            // Unlike the array overloads, an empty list also returns "".
            if (sArray == null || sArray.Count == 0)
            {
                return buffer.ToString();
            }
            int len = sArray.Count;
            for (int i = 0; i < len; i++)
            {
                // Elements may be any object whose ToString text parses as an integer. That text
                // is appended as it stands.
                Convert.ToInt32(sArray[i].ToString().Trim());
                if (i == 0)
                {
                    buffer.Append(" (").Append(sArray[i]);
                }
                else
                {
                    buffer.Append(",").Append(sArray[i]);
                }
            }
            buffer.Append(") ");
            return buffer.ToString();
        }

        /// <summary>
        /// 把一个StringArray拼装成一个SqlInStr
        /// </summary>
        /// <param name="sArray">StringArray</param>
        /// <returns>SqlInStr</returns>

        public static string StringArray2SqlInString(string[] sArray)
        {
            StringBuilder buffer = new StringBuilder(256);
            if (sArray == null)
            {
                return buffer.ToString();
            }
            int len = sArray.Length;
            for (int i = 0; i < len; i++)
            {
                // Doubling single quotes keeps each value inside its own quotes: {"a","O'K"} gives
                // " ('a','O''K') ". A null element becomes ''.
                string value = sArray[i] == null ? null : sArray[i].Replace("'", "''");
                if (i == 0)
                {
                    buffer.Append(" ('").Append(value).Append("'");
                }
                else
                {
                    buffer.Append(",").Append("'").Append(value).Append("'");
                }
            }
            buffer.Append(") ");
            return buffer.ToString();
        }

        #endregion

        #region 字符串切分
        /// <summary>
        /// 把字符串切分成字符串数组
        /// </summary>
        /// <param name="sSource">要切割的字符串</param>
        /// <param name="cSplit">split标记</param>
        /// <returns>切分后的字符串数组</returns>
        public static string[] SplitString2StringArray(string sSource, char cSplit)
        {
            string[] sArray = null;
            if (sSource != null)
            {
                // Split keeps empty pieces, so "1,,2" gives three entries.
                sArray = sSource.Split(cSplit);
            }
            // The result is also null when the first piece is empty, that is, when the source is
            // "" or starts with the separator. ",1,2" gives null even though later pieces exist.
            if (sArray != null && sArray[0].Equals(""))
            {
                sArray = null;
            }
            return sArray;
        }

        /// <summary>
        /// 把字符串切分成int数组
        /// </summary>
        /// <param name="sSource"> 要切割的字符串</param>
        /// <param name="cSplit"> split标记</param>
        /// <returns>字符串转化来的int数组</returns>
        public static int[] SplitString2IntArray(string sSource, char cSplit)
        {
            // A null result from the split passes through as null.
            return StringArray2IntArray(SplitString2StringArray(sSource, cSplit));
        }

        /// <summary>
        /// 把字符串数组转化为int数组
        /// </summary>
        /// <param name="sArray">sString数组</param>
        /// <returns>转化来的Int数组</returns>
        public static int[] StringArray2IntArray(string[] sArray)
        {
            int[] iArray = null;
            if (sArray == null)
            {
                return iArray;
            }
            int len = sArray.Length;
            iArray = new int[len];
            for (int i = 0; i < len; i++)
            {
                // int.Parse allows surrounding whitespace but throws on an empty piece such as the
                // middle one in "1,,2", or on any non-integer piece.
                iArray[i] = int.Parse(sArray[i]);
            }
            return iArray;
        }

        #endregion

        #region 计算差值

        /// <summary>
        /// 用字符串表示秒数之差
        /// </summary>
        /// <param name="nSecond">秒数</param>
        /// <returns>表示秒数之差的字符串</returns>
        public static string Second2String(int nSecond)
        {
            // The current time only anchors the calculation. The span always equals nSecond, so
            // 3661 gives "01:01:01", 90000 gives "1.01:00:00" and -60 gives "-00:01:00".
            DateTime curTime = System.DateTime.Now;
            DateTime lasTime = curTime.AddSeconds(nSecond);
            TimeSpan interTime = lasTime - curTime;
            return interTime.ToString();
        }

        #endregion

        #region CleanString(清除字符串中的攻击代码)

        /// <summary>
        /// 清除字符串中的攻击代码
        /// </summary>
        public static string CleanString(string inputString)
        {
            // Whitespace-only input is returned as it is, without trimming.
            if (string.IsNullOrWhiteSpace(inputString))
            {
                return inputString;
            }
            System.Text.StringBuilder retVal = new System.Text.StringBuilder();
            // Validate the input string
            if ((inputString != null) && (inputString != String.Empty))
            {
                // Leading and trailing whitespace is trimmed before escaping.
                inputString = inputString.Trim();
                for (int i = 0; (i < inputString.Length); i++)
                {
                    switch (inputString[i])
                    {
                        case '"':
                            retVal.Append("&quot;");
                            break;

                        case '<':
                            retVal.Append("&lt;");
                            break;

                        case '>':
                            retVal.Append("&gt;");
                            break;

                        default:
                            retVal.Append(inputString[i]);
                            break;
                    }
                }

                // Quotes are doubled after the loop. The entities added above contain no single
                // quote, so `a'<b` becomes "a''&lt;b".
                retVal.Replace("'", "''");
            }
            return retVal.ToString();
        }

        /// <summary>
        /// 转义
        /// </summary>
        public static string ReplaceString(String inputString)
        {
            if (string.IsNullOrWhiteSpace(inputString))
            {
                // Blank input returns an empty string, never null.
                return String.Empty;
            }
            string retVal = "";
            // Order matters here. % and ; are removed before & becomes &amp; and " becomes &quot;,
            // so the semicolons those entities add survive. & is escaped before &quot; is added,
            // so its & is not escaped again. ' is first doubled and later removed, so no single
            // quote remains: `a'b&c` becomes "ab&amp;c".
            retVal = inputString.Replace("%", "").Replace(";", "").Replace("'", "''").Replace("&", "&amp;").Replace("'", "").Replace("\"", "&quot;").Replace("·", ".").Replace("!", "！").Replace("*", "＊").Replace(":", "：").Replace("?", "？").Replace("~", "～").Replace("...", "……").Replace("?", "‘").Replace("?", "’").Replace("\\", "/").Replace(")", "）").Replace("(", "（");
            return retVal;
        }

        #endregion

        #region 判断字符串是否是数字类型
        /// <summary>
        /// 判断字符串是否为数字类型，如果转换成功的话为数字，如果转换失败就是字符串
        /// </summary>
        /// <param name="str">判断的参数</param>
        /// <returns>如果转换成功返回true，转换失败返回false</returns>
        public static bool IsNumber(string str)
        {
            int i = 0;
            // Only integers within Int32 range pass, with an optional sign and surrounding
            // whitespace: "42" is true, while "1.5", "3000000000" and null are false.
            return int.TryParse(str, out i);
        }

        /// <summary>
        /// 转换为时间戳
        /// </summary>
        /// <param name="time">时间</param>
        /// <returns>时间戳</returns>
        public static Int32 ConvertDateTimeInt(System.DateTime time)
        {
            // TimeZone.ToLocalTime treats the unspecified-kind epoch as UTC and shifts it to local
            // time. DateTime subtraction ignores Kind, so time must be a local clock value to get
            // seconds since the epoch. The cast drops fractional seconds.
            System.DateTime startTime = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            return (int)(time - startTime).TotalSeconds;
        }
        #endregion

        #region 字符串过滤
        /// <summary>
        /// SQL注入过滤
        /// </summary>
        /// <param name="source">原始字符串</param>
        /// <returns>返回过滤后的字符串</returns>
        public static string SqlFilter(string source)
        {
            if (string.IsNullOrWhiteSpace(source))
            {
                return source;
            }
            // Straight quotes, angle brackets, double quotes and "--" are swapped for full-width
            // lookalikes before the keywords are removed.
            source = source.Replace("'", "’");

            source = source.Replace("<", "＜").Replace(">", "＞");

            source = source.Replace("\"", "“");

            source = source.Replace("--", "－－");


            // Entries are matched as plain substrings, not whole words, so "or" and "and" are also
            // cut out of ordinary words: "word" becomes "wd" and "brand" becomes "br".
            string[] dic = { "update", "left(", "length(", "upper(", "substring(", "substr(", "user", "count(", "drop", "script", "iframe", "asc(", "mid(", "char(", "xp_", "exec", "and", "or", "execute", "insert", "select", "delete", "join", "declare", "master.", "+", ",", "like'", "create", "table", "from", "grant", "use", "group_concat", "column_name", "information_schema.columns", "table_schema" };

            RegexOptions ops = RegexOptions.IgnoreCase;
            string previous;
            do
            {
                // Passes repeat until a full pass changes nothing, so nested keywords collapse:
                // "selselectect" becomes "select" and then "". Each change shortens the string, so
                // the loop ends.
                previous = source;
                foreach (var word in dic)
                {
                    // Escaping is needed because +, ( and . are regex metacharacters.
                    source = Regex.Replace(source, Regex.Escape(word), "", ops);
                }
            } while (previous != source);

            return source;
        }

        /// <summary>
        /// 跨站脚本过滤
        /// </summary>
        /// <param name="source">原始字符串</param>
        /// <returns>返回过滤后的字符串</returns>
        public static string XSSFilter(string source)
        {
            if (string.IsNullOrWhiteSpace(source))
            {
                return source;
            }
            string match = "";

            // This filter always URL-decodes, unlike URLFilter, which depends on its flag.
            // UrlDecode also turns '+' into a space.
            var tem = HttpUtility.UrlDecode(source);

            //处理href标签属性 标签含有script指令/含有JS事件/含有iframe指令/含有object指令
            var regexHref = new Regex("href=[\"]?[^(>)\"\']+", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            // The href pattern above also excludes ( and ) from its character class, so here an
            // href match ends at the first parenthesis as well.
            var regexScript = new Regex(@"(<script[^>]*?>.*?)</script>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            var regexJS = new Regex("javascript:", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            var regexIframe = new Regex(@"(<iframe[^>]*?>.*?)</iframe>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            var regexObject = new Regex(@"(<object[^>]*?>.*?)</object>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            // An event attribute must be preceded by whitespace or a quote, followed by an
            // on-prefixed name, = and a double-quoted, single-quoted or bare value. That leading
            // char is removed along with the attribute.
            var innerAttrsEventReg = new Regex(@"([\s""'])(on\w+)\s*=\s*(?:""([^""]+)""|'([^']+)'|([^\s>]+))", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            // Blocks are removed in the same order as in URLFilter.
            tem = regexScript.Replace(tem, "");
            tem = regexIframe.Replace(tem, "");
            tem = regexObject.Replace(tem, "");

            Match m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexScript.Match(match).Success)
                {
                    match = regexScript.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }
            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexJS.Match(match).Success)
                {
                    match = regexJS.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }

            // This pass strips event attributes found inside each href match. URLFilter has no
            // equivalent pass.
            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                var tr = innerAttrsEventReg.Match(match);
                if (tr.Success)
                {
                    match = innerAttrsEventReg.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }

            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexIframe.Match(match).Success)
                {
                    match = regexIframe.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }

            m = regexHref.Match(tem);
            while (m.Success)
            {
                match = m.Groups[0].Value;
                if (regexObject.Match(match).Success)
                {
                    match = regexObject.Replace(match, "");
                    tem = tem.Replace(m.Groups[0].Value, match);
                }
                m = m.NextMatch();
            }


            // There is no onlyScript stage, so the broader removals URLFilter can apply do not
            // happen here.
            return tem;
        }

        /// <summary>
        /// HTML 中的 Flash过滤
        /// </summary>
        /// <param name="htmlCode">原始HTML内容</param>
        /// <returns>返回过滤后的HTML</returns>
        public static string FlashFilter(string htmlCode)
        {
            if (string.IsNullOrWhiteSpace(htmlCode))
            {
                return htmlCode;
            }
            // The lazy match ends at the first closing tag of the same kind, and [\s\S] lets it
            // span lines. Without IgnoreCase, only lowercase object and embed tags are removed.
            // Multiline only affects ^ and $, which the pattern does not use.
            string pattern = @"(<object[\s\S]+?<\/object[^>]*>)|(<embed[\s\S]+?<\/embed[^>]*>)";
            return System.Text.RegularExpressions.Regex.Replace(htmlCode, pattern, "", System.Text.RegularExpressions.RegexOptions.Multiline);
        }

        /// <summary>
        /// 判断是否有效的IP。
        /// </summary>
        /// <param name="ipAddress">IP地址字符串。</param>
        /// <returns>如果参数为有效的IP地址返回true，否则返回false。</returns>
        public static Boolean IsIPAddress(string ipAddress)
        {
            if (string.IsNullOrWhiteSpace(ipAddress))
            {
                return false;
            }
            // Trimming happens before the length check, so surrounding spaces do not count toward
            // the length.
            ipAddress = ipAddress.Trim();
            if (ipAddress.Length < 7 || ipAddress.Length > 15)
            {
                return false;
            }

            const string pattern = "^(?:(?:[0-9]{1,3}\\.){3}[0-9]{1,3})$";
            var check = new Regex(pattern, RegexOptions.IgnoreCase);

            return (check.IsMatch(ipAddress));
        }

        /// <summary>
        /// 取出两个字符串之间的字符
        /// </summary>
        /// <param name="str">待截取的字符串</param>
        /// <param name="startStr">起始字符</param>
        /// <param name="endStr">终止字符</param>
        /// <returns>两个字符串之间的字符</returns>
        public static string CutString(string str, string startStr, string endStr)
        {
            if (string.IsNullOrWhiteSpace(str))
            {
                return "";
            }

            // The search takes the first occurrence of startStr. A null startStr or endStr throws,
            // and an empty startStr matches at 0.
            int i = str.IndexOf(startStr, 0);//截取开始位置
            if (i < 0)
            {
                return "";
            }
            // Moving past startStr keeps it out of the result.
            i += startStr.Length;

            // endStr is searched for only after startStr: "a[b]c" with "[" and "]" gives i = 2, j
            // = 3 and "b".
            int j = str.IndexOf(endStr, i);//截取结束位置
            if (j < 0)
            {
                return "";
            }

            // When endStr directly follows startStr, the result is "".
            return str.Substring(i, j - i); //截取指定字符

        }
        #endregion

    }

}
