Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    Partial Friend Class ResourceStrings
        
        Friend Shared ReadOnly Property R48820() As String
            Get
                Return ResourceManager.GetString("R48820", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48821() As String
            Get
                Return ResourceManager.GetString("R48821", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48822() As String
            Get
                Return ResourceManager.GetString("R48822", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48823() As String
            Get
                Return ResourceManager.GetString("R48823", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48824() As String
            Get
                Return ResourceManager.GetString("R48824", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48830() As String
            Get
                Return ResourceManager.GetString("R48830", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48831() As String
            Get
                Return ResourceManager.GetString("R48831", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48832() As String
            Get
                Return ResourceManager.GetString("R48832", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48833() As String
            Get
                Return ResourceManager.GetString("R48833", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48834() As String
            Get
                Return ResourceManager.GetString("R48834", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48835() As String
            Get
                Return ResourceManager.GetString("R48835", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48836() As String
            Get
                Return ResourceManager.GetString("R48836", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48837() As String
            Get
                Return ResourceManager.GetString("R48837", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48838() As String
            Get
                Return ResourceManager.GetString("R48838", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R48839() As String
            Get
                Return ResourceManager.GetString("R48839", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49() As String
            Get
                Return ResourceManager.GetString("R49", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49000() As String
            Get
                Return ResourceManager.GetString("R49000", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49001() As String
            Get
                Return ResourceManager.GetString("R49001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49002() As String
            Get
                Return ResourceManager.GetString("R49002", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49003() As String
            Get
                Return ResourceManager.GetString("R49003", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49004() As String
            Get
                Return ResourceManager.GetString("R49004", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49005() As String
            Get
                Return ResourceManager.GetString("R49005", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49006() As String
            Get
                Return ResourceManager.GetString("R49006", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49007() As String
            Get
                Return ResourceManager.GetString("R49007", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49008() As String
            Get
                Return ResourceManager.GetString("R49008", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49009() As String
            Get
                Return ResourceManager.GetString("R49009", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49010() As String
            Get
                Return ResourceManager.GetString("R49010", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49011() As String
            Get
                Return ResourceManager.GetString("R49011", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49100() As String
            Get
                Return ResourceManager.GetString("R49100", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49101() As String
            Get
                Return ResourceManager.GetString("R49101", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49102() As String
            Get
                Return ResourceManager.GetString("R49102", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49103() As String
            Get
                Return ResourceManager.GetString("R49103", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49104() As String
            Get
                Return ResourceManager.GetString("R49104", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49105() As String
            Get
                Return ResourceManager.GetString("R49105", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49106() As String
            Get
                Return ResourceManager.GetString("R49106", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49107() As String
            Get
                Return ResourceManager.GetString("R49107", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49108() As String
            Get
                Return ResourceManager.GetString("R49108", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49200() As String
            Get
                Return ResourceManager.GetString("R49200", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49201() As String
            Get
                Return ResourceManager.GetString("R49201", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49202() As String
            Get
                Return ResourceManager.GetString("R49202", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49203() As String
            Get
                Return ResourceManager.GetString("R49203", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49204() As String
            Get
                Return ResourceManager.GetString("R49204", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49205() As String
            Get
                Return ResourceManager.GetString("R49205", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49206() As String
            Get
                Return ResourceManager.GetString("R49206", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49207() As String
            Get
                Return ResourceManager.GetString("R49207", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49208() As String
            Get
                Return ResourceManager.GetString("R49208", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49209() As String
            Get
                Return ResourceManager.GetString("R49209", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49210() As String
            Get
                Return ResourceManager.GetString("R49210", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49211() As String
            Get
                Return ResourceManager.GetString("R49211", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49212() As String
            Get
                Return ResourceManager.GetString("R49212", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49213() As String
            Get
                Return ResourceManager.GetString("R49213", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49214() As String
            Get
                Return ResourceManager.GetString("R49214", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49215() As String
            Get
                Return ResourceManager.GetString("R49215", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49216() As String
            Get
                Return ResourceManager.GetString("R49216", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49217() As String
            Get
                Return ResourceManager.GetString("R49217", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49218() As String
            Get
                Return ResourceManager.GetString("R49218", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49219() As String
            Get
                Return ResourceManager.GetString("R49219", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49220() As String
            Get
                Return ResourceManager.GetString("R49220", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49221() As String
            Get
                Return ResourceManager.GetString("R49221", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49222() As String
            Get
                Return ResourceManager.GetString("R49222", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49700() As String
            Get
                Return ResourceManager.GetString("R49700", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49701() As String
            Get
                Return ResourceManager.GetString("R49701", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49702() As String
            Get
                Return ResourceManager.GetString("R49702", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49703() As String
            Get
                Return ResourceManager.GetString("R49703", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49704() As String
            Get
                Return ResourceManager.GetString("R49704", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49705() As String
            Get
                Return ResourceManager.GetString("R49705", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49706() As String
            Get
                Return ResourceManager.GetString("R49706", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49707() As String
            Get
                Return ResourceManager.GetString("R49707", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49708() As String
            Get
                Return ResourceManager.GetString("R49708", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49709() As String
            Get
                Return ResourceManager.GetString("R49709", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49710() As String
            Get
                Return ResourceManager.GetString("R49710", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49711() As String
            Get
                Return ResourceManager.GetString("R49711", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49712() As String
            Get
                Return ResourceManager.GetString("R49712", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49713() As String
            Get
                Return ResourceManager.GetString("R49713", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49714() As String
            Get
                Return ResourceManager.GetString("R49714", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49715() As String
            Get
                Return ResourceManager.GetString("R49715", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49716() As String
            Get
                Return ResourceManager.GetString("R49716", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49717() As String
            Get
                Return ResourceManager.GetString("R49717", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49718() As String
            Get
                Return ResourceManager.GetString("R49718", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49719() As String
            Get
                Return ResourceManager.GetString("R49719", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49720() As String
            Get
                Return ResourceManager.GetString("R49720", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49721() As String
            Get
                Return ResourceManager.GetString("R49721", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49722() As String
            Get
                Return ResourceManager.GetString("R49722", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49723() As String
            Get
                Return ResourceManager.GetString("R49723", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49800() As String
            Get
                Return ResourceManager.GetString("R49800", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49801() As String
            Get
                Return ResourceManager.GetString("R49801", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49802() As String
            Get
                Return ResourceManager.GetString("R49802", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49803() As String
            Get
                Return ResourceManager.GetString("R49803", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49804() As String
            Get
                Return ResourceManager.GetString("R49804", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49805() As String
            Get
                Return ResourceManager.GetString("R49805", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49806() As String
            Get
                Return ResourceManager.GetString("R49806", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49807() As String
            Get
                Return ResourceManager.GetString("R49807", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49808() As String
            Get
                Return ResourceManager.GetString("R49808", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49809() As String
            Get
                Return ResourceManager.GetString("R49809", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49810() As String
            Get
                Return ResourceManager.GetString("R49810", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49811() As String
            Get
                Return ResourceManager.GetString("R49811", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49812() As String
            Get
                Return ResourceManager.GetString("R49812", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49813() As String
            Get
                Return ResourceManager.GetString("R49813", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49814() As String
            Get
                Return ResourceManager.GetString("R49814", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49900() As String
            Get
                Return ResourceManager.GetString("R49900", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49901() As String
            Get
                Return ResourceManager.GetString("R49901", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49903() As String
            Get
                Return ResourceManager.GetString("R49903", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49904() As String
            Get
                Return ResourceManager.GetString("R49904", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49905() As String
            Get
                Return ResourceManager.GetString("R49905", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49906() As String
            Get
                Return ResourceManager.GetString("R49906", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49907() As String
            Get
                Return ResourceManager.GetString("R49907", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49908() As String
            Get
                Return ResourceManager.GetString("R49908", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49909() As String
            Get
                Return ResourceManager.GetString("R49909", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R49910() As String
            Get
                Return ResourceManager.GetString("R49910", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5() As String
            Get
                Return ResourceManager.GetString("R5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50() As String
            Get
                Return ResourceManager.GetString("R50", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50000() As String
            Get
                Return ResourceManager.GetString("R50000", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50001() As String
            Get
                Return ResourceManager.GetString("R50001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50002() As String
            Get
                Return ResourceManager.GetString("R50002", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50003() As String
            Get
                Return ResourceManager.GetString("R50003", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50004() As String
            Get
                Return ResourceManager.GetString("R50004", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50005() As String
            Get
                Return ResourceManager.GetString("R50005", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50006() As String
            Get
                Return ResourceManager.GetString("R50006", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50007() As String
            Get
                Return ResourceManager.GetString("R50007", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50008() As String
            Get
                Return ResourceManager.GetString("R50008", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50009() As String
            Get
                Return ResourceManager.GetString("R50009", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50010() As String
            Get
                Return ResourceManager.GetString("R50010", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50011() As String
            Get
                Return ResourceManager.GetString("R50011", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50012() As String
            Get
                Return ResourceManager.GetString("R50012", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50013() As String
            Get
                Return ResourceManager.GetString("R50013", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50014() As String
            Get
                Return ResourceManager.GetString("R50014", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50015() As String
            Get
                Return ResourceManager.GetString("R50015", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50016() As String
            Get
                Return ResourceManager.GetString("R50016", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50017() As String
            Get
                Return ResourceManager.GetString("R50017", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50018() As String
            Get
                Return ResourceManager.GetString("R50018", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50019() As String
            Get
                Return ResourceManager.GetString("R50019", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50020() As String
            Get
                Return ResourceManager.GetString("R50020", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50021() As String
            Get
                Return ResourceManager.GetString("R50021", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50022() As String
            Get
                Return ResourceManager.GetString("R50022", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50023() As String
            Get
                Return ResourceManager.GetString("R50023", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50024() As String
            Get
                Return ResourceManager.GetString("R50024", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50025() As String
            Get
                Return ResourceManager.GetString("R50025", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50026() As String
            Get
                Return ResourceManager.GetString("R50026", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50027() As String
            Get
                Return ResourceManager.GetString("R50027", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50028() As String
            Get
                Return ResourceManager.GetString("R50028", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50029() As String
            Get
                Return ResourceManager.GetString("R50029", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50030() As String
            Get
                Return ResourceManager.GetString("R50030", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50031() As String
            Get
                Return ResourceManager.GetString("R50031", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50032() As String
            Get
                Return ResourceManager.GetString("R50032", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50033() As String
            Get
                Return ResourceManager.GetString("R50033", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50034() As String
            Get
                Return ResourceManager.GetString("R50034", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50035() As String
            Get
                Return ResourceManager.GetString("R50035", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50036() As String
            Get
                Return ResourceManager.GetString("R50036", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50037() As String
            Get
                Return ResourceManager.GetString("R50037", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50038() As String
            Get
                Return ResourceManager.GetString("R50038", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50039() As String
            Get
                Return ResourceManager.GetString("R50039", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50040() As String
            Get
                Return ResourceManager.GetString("R50040", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50041() As String
            Get
                Return ResourceManager.GetString("R50041", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50042() As String
            Get
                Return ResourceManager.GetString("R50042", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50043() As String
            Get
                Return ResourceManager.GetString("R50043", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50044() As String
            Get
                Return ResourceManager.GetString("R50044", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50045() As String
            Get
                Return ResourceManager.GetString("R50045", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50046() As String
            Get
                Return ResourceManager.GetString("R50046", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50047() As String
            Get
                Return ResourceManager.GetString("R50047", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50048() As String
            Get
                Return ResourceManager.GetString("R50048", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50049() As String
            Get
                Return ResourceManager.GetString("R50049", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50050() As String
            Get
                Return ResourceManager.GetString("R50050", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50051() As String
            Get
                Return ResourceManager.GetString("R50051", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50052() As String
            Get
                Return ResourceManager.GetString("R50052", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50053() As String
            Get
                Return ResourceManager.GetString("R50053", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50054() As String
            Get
                Return ResourceManager.GetString("R50054", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50055() As String
            Get
                Return ResourceManager.GetString("R50055", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50056() As String
            Get
                Return ResourceManager.GetString("R50056", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50057() As String
            Get
                Return ResourceManager.GetString("R50057", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50058() As String
            Get
                Return ResourceManager.GetString("R50058", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50059() As String
            Get
                Return ResourceManager.GetString("R50059", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50060() As String
            Get
                Return ResourceManager.GetString("R50060", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50061() As String
            Get
                Return ResourceManager.GetString("R50061", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50062() As String
            Get
                Return ResourceManager.GetString("R50062", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50063() As String
            Get
                Return ResourceManager.GetString("R50063", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50064() As String
            Get
                Return ResourceManager.GetString("R50064", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50065() As String
            Get
                Return ResourceManager.GetString("R50065", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50066() As String
            Get
                Return ResourceManager.GetString("R50066", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50067() As String
            Get
                Return ResourceManager.GetString("R50067", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50068() As String
            Get
                Return ResourceManager.GetString("R50068", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50069() As String
            Get
                Return ResourceManager.GetString("R50069", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50070() As String
            Get
                Return ResourceManager.GetString("R50070", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50071() As String
            Get
                Return ResourceManager.GetString("R50071", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50072() As String
            Get
                Return ResourceManager.GetString("R50072", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50073() As String
            Get
                Return ResourceManager.GetString("R50073", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50074() As String
            Get
                Return ResourceManager.GetString("R50074", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50075() As String
            Get
                Return ResourceManager.GetString("R50075", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50076() As String
            Get
                Return ResourceManager.GetString("R50076", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50077() As String
            Get
                Return ResourceManager.GetString("R50077", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50078() As String
            Get
                Return ResourceManager.GetString("R50078", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50079() As String
            Get
                Return ResourceManager.GetString("R50079", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50080() As String
            Get
                Return ResourceManager.GetString("R50080", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50081() As String
            Get
                Return ResourceManager.GetString("R50081", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50082() As String
            Get
                Return ResourceManager.GetString("R50082", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50083() As String
            Get
                Return ResourceManager.GetString("R50083", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50084() As String
            Get
                Return ResourceManager.GetString("R50084", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50085() As String
            Get
                Return ResourceManager.GetString("R50085", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50086() As String
            Get
                Return ResourceManager.GetString("R50086", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50087() As String
            Get
                Return ResourceManager.GetString("R50087", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50088() As String
            Get
                Return ResourceManager.GetString("R50088", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50089() As String
            Get
                Return ResourceManager.GetString("R50089", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50090() As String
            Get
                Return ResourceManager.GetString("R50090", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50091() As String
            Get
                Return ResourceManager.GetString("R50091", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50092() As String
            Get
                Return ResourceManager.GetString("R50092", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50093() As String
            Get
                Return ResourceManager.GetString("R50093", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50094() As String
            Get
                Return ResourceManager.GetString("R50094", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50095() As String
            Get
                Return ResourceManager.GetString("R50095", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50096() As String
            Get
                Return ResourceManager.GetString("R50096", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50097() As String
            Get
                Return ResourceManager.GetString("R50097", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50098() As String
            Get
                Return ResourceManager.GetString("R50098", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50099() As String
            Get
                Return ResourceManager.GetString("R50099", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50100() As String
            Get
                Return ResourceManager.GetString("R50100", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50101() As String
            Get
                Return ResourceManager.GetString("R50101", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50102() As String
            Get
                Return ResourceManager.GetString("R50102", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50103() As String
            Get
                Return ResourceManager.GetString("R50103", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50104() As String
            Get
                Return ResourceManager.GetString("R50104", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50105() As String
            Get
                Return ResourceManager.GetString("R50105", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50106() As String
            Get
                Return ResourceManager.GetString("R50106", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50107() As String
            Get
                Return ResourceManager.GetString("R50107", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50108() As String
            Get
                Return ResourceManager.GetString("R50108", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50109() As String
            Get
                Return ResourceManager.GetString("R50109", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50110() As String
            Get
                Return ResourceManager.GetString("R50110", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50111() As String
            Get
                Return ResourceManager.GetString("R50111", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50112() As String
            Get
                Return ResourceManager.GetString("R50112", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50113() As String
            Get
                Return ResourceManager.GetString("R50113", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50114() As String
            Get
                Return ResourceManager.GetString("R50114", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50115() As String
            Get
                Return ResourceManager.GetString("R50115", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50116() As String
            Get
                Return ResourceManager.GetString("R50116", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50117() As String
            Get
                Return ResourceManager.GetString("R50117", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50118() As String
            Get
                Return ResourceManager.GetString("R50118", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50119() As String
            Get
                Return ResourceManager.GetString("R50119", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50120() As String
            Get
                Return ResourceManager.GetString("R50120", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50121() As String
            Get
                Return ResourceManager.GetString("R50121", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50122() As String
            Get
                Return ResourceManager.GetString("R50122", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50123() As String
            Get
                Return ResourceManager.GetString("R50123", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50124() As String
            Get
                Return ResourceManager.GetString("R50124", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50125() As String
            Get
                Return ResourceManager.GetString("R50125", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50126() As String
            Get
                Return ResourceManager.GetString("R50126", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50127() As String
            Get
                Return ResourceManager.GetString("R50127", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50128() As String
            Get
                Return ResourceManager.GetString("R50128", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50129() As String
            Get
                Return ResourceManager.GetString("R50129", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50130() As String
            Get
                Return ResourceManager.GetString("R50130", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50131() As String
            Get
                Return ResourceManager.GetString("R50131", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50132() As String
            Get
                Return ResourceManager.GetString("R50132", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50133() As String
            Get
                Return ResourceManager.GetString("R50133", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50134() As String
            Get
                Return ResourceManager.GetString("R50134", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50135() As String
            Get
                Return ResourceManager.GetString("R50135", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50136() As String
            Get
                Return ResourceManager.GetString("R50136", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50137() As String
            Get
                Return ResourceManager.GetString("R50137", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50138() As String
            Get
                Return ResourceManager.GetString("R50138", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50139() As String
            Get
                Return ResourceManager.GetString("R50139", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50140() As String
            Get
                Return ResourceManager.GetString("R50140", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50141() As String
            Get
                Return ResourceManager.GetString("R50141", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50142() As String
            Get
                Return ResourceManager.GetString("R50142", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50143() As String
            Get
                Return ResourceManager.GetString("R50143", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50144() As String
            Get
                Return ResourceManager.GetString("R50144", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50145() As String
            Get
                Return ResourceManager.GetString("R50145", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50146() As String
            Get
                Return ResourceManager.GetString("R50146", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50147() As String
            Get
                Return ResourceManager.GetString("R50147", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50148() As String
            Get
                Return ResourceManager.GetString("R50148", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50149() As String
            Get
                Return ResourceManager.GetString("R50149", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50150() As String
            Get
                Return ResourceManager.GetString("R50150", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50151() As String
            Get
                Return ResourceManager.GetString("R50151", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50152() As String
            Get
                Return ResourceManager.GetString("R50152", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50153() As String
            Get
                Return ResourceManager.GetString("R50153", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50154() As String
            Get
                Return ResourceManager.GetString("R50154", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50155() As String
            Get
                Return ResourceManager.GetString("R50155", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50156() As String
            Get
                Return ResourceManager.GetString("R50156", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50157() As String
            Get
                Return ResourceManager.GetString("R50157", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50158() As String
            Get
                Return ResourceManager.GetString("R50158", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50159() As String
            Get
                Return ResourceManager.GetString("R50159", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50160() As String
            Get
                Return ResourceManager.GetString("R50160", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50161() As String
            Get
                Return ResourceManager.GetString("R50161", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50162() As String
            Get
                Return ResourceManager.GetString("R50162", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50163() As String
            Get
                Return ResourceManager.GetString("R50163", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50164() As String
            Get
                Return ResourceManager.GetString("R50164", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50165() As String
            Get
                Return ResourceManager.GetString("R50165", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50166() As String
            Get
                Return ResourceManager.GetString("R50166", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50167() As String
            Get
                Return ResourceManager.GetString("R50167", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50168() As String
            Get
                Return ResourceManager.GetString("R50168", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50169() As String
            Get
                Return ResourceManager.GetString("R50169", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50170() As String
            Get
                Return ResourceManager.GetString("R50170", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50171() As String
            Get
                Return ResourceManager.GetString("R50171", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50172() As String
            Get
                Return ResourceManager.GetString("R50172", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50173() As String
            Get
                Return ResourceManager.GetString("R50173", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R50174() As String
            Get
                Return ResourceManager.GetString("R50174", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
