using System.ComponentModel;
namespace EsWeb.Models {
    /// <summary>
    /// Members are matched by their numeric value, not by order. The values run 0x01 to 0x07 and
    /// then jump to 0x14 to 0x18, so keep existing numbers when adding a member, and never
    /// renumber.
    /// </summary>
    public enum Enum_baseType
    {
        /// <summary>
        /// 파일명  esBaseType.h
        /// EDI기준문서의 필드속성  영문  한글 등록범위
        /// 망라된 편집기 속성
        /// 설명    현황 파일현황.h
        /// </summary>
        /// iESBaseType.h
        /// EDI기준문서의 필드속성
        /// 1)  숫자    esTypeNum   Num 숫자    숫자 0∼9 및 기호(+, -, .)
        /// 2)  문자    esTypeString    Char    문자    숫자 및 문자
        /// 3)  일자    esTypeDate  Date    일자    8자리 숫자(예) 95.01.01 → 95/01/01)
        /// 4)  L O G I C    esTypeLogic Logic   여부    0/1
        /// 5)  2D바코드 esTypeLink  link    2D바코드    2차원바코드에 사용하는 각종 테이블-
        /// 6)  변수(동적화)    esTypeVar   Var 변수    변수
        /// 7)  그림    esTypePic   Pic 그림    1/2/4/8/16/24/32/64/256 bit 8 bit grayscale filelld는 찾아갈위치를 지정
        /// 8)  url URL url 바로가기 reg 브라우저main file path 에 file path 부착
        /// 9)  파일포인터   fp  FP  file pointer    dstr 영역의 offset 위치를 지정
        /// 10) 2d바코드    esType2dBarcode 2D  2d바코드    2차원바코드에 사용하는 각종 테이블-
        /// 2d바코드에 넣을1. 숫자타입코드    esTypeEncode Encode  encode  2d바코드에 넣을 숫자타입코드와char타입코드를 SET-
        /// 2. CHar 타입코드    esTypeDe 전사반대	입력된 숫자타입과 char타입코드를 각 코드별로 SET	
        /// 2D바코드 고안1. 서명    esTypeSign Sign    sign 서명 등     2차원바코드에 serial번호를 보고 sign DATA 를 찾아 Sign
        /// 화면Sign pad현황 파일현황.h
        /// EDI 기준 문서       필드속성                공통            필드속성                서버
        /// 1)  숫자        esTypeNum(Num)                              esTypeNumber
        /// 2)  문자        esTypeString(Char)                          esTypeText
        /// 3)  일자        esTypeDate(Date)                            esTypeDate
        /// 4)  LOGIC(여부)     esTypeLogic(Logic)                          esTypeLogic
        /// 5)  2d바코드        esTypeLink(link)            esTypeLink  eLanguageResource
        ///                                                              esTypeResource
        ///                                                              esTypeFile
        /// 6)  변수(동적화)        esTypeVar(Var)                              esTypeVariable
        /// 7)  그림        esTypePic(Pic)                              EsTypePic
        /// 8)  URL         esTypeUrl
        /// 9)  FP(file pointer)    esTypeFp                            EsTypeFp
        /// 10) 2d바코드        esType2dBarcode             esType2dBarcode     EsType2dBarcode  
        /// 2d바코드에 넣을1. 숫자타입코드 esTypeEncode             esTypeEncode ESTYPEENCODE
        /// ESTYPEDECODE
        /// 2. char타입코드 esTypeDecode                            esTypeDecode            (Server)
        /// 2d바코드 고안1. 서명    esTypeSign                  esTypeSign          EsTypeSign                  
        /// 2. 직인 EsTypeStamp             
        /// 2d barcode 사용자정의        
        /// esTypeGps                   EsTypeGps               서버
        /// esTypeCreditcard            EsType1d                                    

        [Description ("getileInt or getDetileNumber")]
        esTypeNone = 0x00,

        /// <summary>
        /// The Description text is for readers only. No code here reads it.
        /// </summary>
        [Description ("Num 숫자   0∼9 및 기호(+, -, .)")]
        esTypeNum = 0x01,

        [Description ("Char 문자    숫자 및 문자")]
        esTypeString = 0x02,

        [Description ("Date 일자    8자리 숫자(예) 95.01.01 → 95 / 01 / 01)")]
        esTypeDate = 0x03,

        [Description ("LOGIC(여부)  0 / 1")]
        esTypeLogic = 0x04,

        [Description ("Link 2D바코드    * 2차원바코드에 사용하는 각종 테이블-")]
        esTypeVar = 0x05,

        [Description ("그림   1 / 2 / 4 / 8 / 16 / 24 / 32 / 64 / 256 bit")]
        esTypePic = 0x06,

        [Description ("URL    LOGNDateServer의 URL path와 URL의 filepath를 함께 넣음")]
        esTypeLink = 0x07,

        /// <summary>
        /// The numbering jumps from 0x07 to 0x14 here. Values in between are unassigned, so a cast
        /// from an unknown int gives an unnamed member, not an error.
        /// </summary>
        [Description ("FpObjectStruct 구조체에 DATA • PARAMETER의file pointer만 기록함")]
        esTypeUrl = 0x14,

        [Description ("FP file pointer    dstr영역의 offset 위치를 지정")]
        esTypeFp = 0x15,

        /// <summary>
        /// These last three members have empty descriptions. Anything that shows the Description to
        /// users will print nothing for them.
        /// </summary>
        [Description ("")]
        esType2dBarcode = 0x16,

        [Description ("")]
        esTypeEncode = 0x17,

        [Description ("")]
        esTypeSign = 0x18,
    }
}
