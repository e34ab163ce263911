Namespace My.Resources

    Partial Friend Class ResourceStrings

        Friend Shared ReadOnly Property R26000() As String
            Get
                Return ResourceManager.GetString("R26000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26001() As String
            Get
                Return ResourceManager.GetString("R26001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26002() As String
            Get
                Return ResourceManager.GetString("R26002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26003() As String
            Get
                Return ResourceManager.GetString("R26003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26004() As String
            Get
                Return ResourceManager.GetString("R26004", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26005() As String
            Get
                Return ResourceManager.GetString("R26005", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26006() As String
            Get
                Return ResourceManager.GetString("R26006", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26007() As String
            Get
                Return ResourceManager.GetString("R26007", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26008() As String
            Get
                Return ResourceManager.GetString("R26008", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26009() As String
            Get
                Return ResourceManager.GetString("R26009", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26010() As String
            Get
                Return ResourceManager.GetString("R26010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26011() As String
            Get
                Return ResourceManager.GetString("R26011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26012() As String
            Get
                Return ResourceManager.GetString("R26012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26013() As String
            Get
                Return ResourceManager.GetString("R26013", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26014() As String
            Get
                Return ResourceManager.GetString("R26014", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26015() As String
            Get
                Return ResourceManager.GetString("R26015", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26016() As String
            Get
                Return ResourceManager.GetString("R26016", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26017() As String
            Get
                Return ResourceManager.GetString("R26017", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26018() As String
            Get
                Return ResourceManager.GetString("R26018", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26019() As String
            Get
                Return ResourceManager.GetString("R26019", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26020() As String
            Get
                Return ResourceManager.GetString("R26020", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26021() As String
            Get
                Return ResourceManager.GetString("R26021", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26022() As String
            Get
                Return ResourceManager.GetString("R26022", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26023() As String
            Get
                Return ResourceManager.GetString("R26023", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26024() As String
            Get
                Return ResourceManager.GetString("R26024", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26025() As String
            Get
                Return ResourceManager.GetString("R26025", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26200() As String
            Get
                Return ResourceManager.GetString("R26200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26201() As String
            Get
                Return ResourceManager.GetString("R26201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26202() As String
            Get
                Return ResourceManager.GetString("R26202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26203() As String
            Get
                Return ResourceManager.GetString("R26203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26204() As String
            Get
                Return ResourceManager.GetString("R26204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26205() As String
            Get
                Return ResourceManager.GetString("R26205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26206() As String
            Get
                Return ResourceManager.GetString("R26206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26207() As String
            Get
                Return ResourceManager.GetString("R26207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26208() As String
            Get
                Return ResourceManager.GetString("R26208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26209() As String
            Get
                Return ResourceManager.GetString("R26209", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26210() As String
            Get
                Return ResourceManager.GetString("R26210", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26500() As String
            Get
                Return ResourceManager.GetString("R26500", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26501() As String
            Get
                Return ResourceManager.GetString("R26501", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26502() As String
            Get
                Return ResourceManager.GetString("R26502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26503() As String
            Get
                Return ResourceManager.GetString("R26503", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26504() As String
            Get
                Return ResourceManager.GetString("R26504", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26505() As String
            Get
                Return ResourceManager.GetString("R26505", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R266() As String
            Get
                Return ResourceManager.GetString("R266", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26800() As String
            Get
                Return ResourceManager.GetString("R26800", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26801() As String
            Get
                Return ResourceManager.GetString("R26801", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26802() As String
            Get
                Return ResourceManager.GetString("R26802", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26803() As String
            Get
                Return ResourceManager.GetString("R26803", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26804() As String
            Get
                Return ResourceManager.GetString("R26804", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26805() As String
            Get
                Return ResourceManager.GetString("R26805", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26806() As String
            Get
                Return ResourceManager.GetString("R26806", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26807() As String
            Get
                Return ResourceManager.GetString("R26807", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26808() As String
            Get
                Return ResourceManager.GetString("R26808", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26809() As String
            Get
                Return ResourceManager.GetString("R26809", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26810() As String
            Get
                Return ResourceManager.GetString("R26810", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26811() As String
            Get
                Return ResourceManager.GetString("R26811", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26812() As String
            Get
                Return ResourceManager.GetString("R26812", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26813() As String
            Get
                Return ResourceManager.GetString("R26813", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26814() As String
            Get
                Return ResourceManager.GetString("R26814", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26900() As String
            Get
                Return ResourceManager.GetString("R26900", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26901() As String
            Get
                Return ResourceManager.GetString("R26901", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R26902() As String
            Get
                Return ResourceManager.GetString("R26902", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27() As String
            Get
                Return ResourceManager.GetString("R27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2700() As String
            Get
                Return ResourceManager.GetString("R2700", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27000() As String
            Get
                Return ResourceManager.GetString("R27000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27001() As String
            Get
                Return ResourceManager.GetString("R27001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27002() As String
            Get
                Return ResourceManager.GetString("R27002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27003() As String
            Get
                Return ResourceManager.GetString("R27003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27004() As String
            Get
                Return ResourceManager.GetString("R27004", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27005() As String
            Get
                Return ResourceManager.GetString("R27005", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27006() As String
            Get
                Return ResourceManager.GetString("R27006", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27007() As String
            Get
                Return ResourceManager.GetString("R27007", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27008() As String
            Get
                Return ResourceManager.GetString("R27008", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27009() As String
            Get
                Return ResourceManager.GetString("R27009", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27010() As String
            Get
                Return ResourceManager.GetString("R27010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27011() As String
            Get
                Return ResourceManager.GetString("R27011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27012() As String
            Get
                Return ResourceManager.GetString("R27012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27013() As String
            Get
                Return ResourceManager.GetString("R27013", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27014() As String
            Get
                Return ResourceManager.GetString("R27014", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27015() As String
            Get
                Return ResourceManager.GetString("R27015", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27016() As String
            Get
                Return ResourceManager.GetString("R27016", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27017() As String
            Get
                Return ResourceManager.GetString("R27017", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27018() As String
            Get
                Return ResourceManager.GetString("R27018", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27019() As String
            Get
                Return ResourceManager.GetString("R27019", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2702() As String
            Get
                Return ResourceManager.GetString("R2702", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27020() As String
            Get
                Return ResourceManager.GetString("R27020", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27021() As String
            Get
                Return ResourceManager.GetString("R27021", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27022() As String
            Get
                Return ResourceManager.GetString("R27022", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27023() As String
            Get
                Return ResourceManager.GetString("R27023", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27024() As String
            Get
                Return ResourceManager.GetString("R27024", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27025() As String
            Get
                Return ResourceManager.GetString("R27025", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27026() As String
            Get
                Return ResourceManager.GetString("R27026", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27027() As String
            Get
                Return ResourceManager.GetString("R27027", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2703() As String
            Get
                Return ResourceManager.GetString("R2703", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2704() As String
            Get
                Return ResourceManager.GetString("R2704", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2705() As String
            Get
                Return ResourceManager.GetString("R2705", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2706() As String
            Get
                Return ResourceManager.GetString("R2706", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2707() As String
            Get
                Return ResourceManager.GetString("R2707", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27100() As String
            Get
                Return ResourceManager.GetString("R27100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27101() As String
            Get
                Return ResourceManager.GetString("R27101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27102() As String
            Get
                Return ResourceManager.GetString("R27102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27103() As String
            Get
                Return ResourceManager.GetString("R27103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27104() As String
            Get
                Return ResourceManager.GetString("R27104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27105() As String
            Get
                Return ResourceManager.GetString("R27105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27106() As String
            Get
                Return ResourceManager.GetString("R27106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27107() As String
            Get
                Return ResourceManager.GetString("R27107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27108() As String
            Get
                Return ResourceManager.GetString("R27108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27109() As String
            Get
                Return ResourceManager.GetString("R27109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2711() As String
            Get
                Return ResourceManager.GetString("R2711", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27110() As String
            Get
                Return ResourceManager.GetString("R27110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27111() As String
            Get
                Return ResourceManager.GetString("R27111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27112() As String
            Get
                Return ResourceManager.GetString("R27112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27113() As String
            Get
                Return ResourceManager.GetString("R27113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27114() As String
            Get
                Return ResourceManager.GetString("R27114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27115() As String
            Get
                Return ResourceManager.GetString("R27115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27116() As String
            Get
                Return ResourceManager.GetString("R27116", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27117() As String
            Get
                Return ResourceManager.GetString("R27117", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27118() As String
            Get
                Return ResourceManager.GetString("R27118", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27119() As String
            Get
                Return ResourceManager.GetString("R27119", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2712() As String
            Get
                Return ResourceManager.GetString("R2712", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27120() As String
            Get
                Return ResourceManager.GetString("R27120", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27121() As String
            Get
                Return ResourceManager.GetString("R27121", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27122() As String
            Get
                Return ResourceManager.GetString("R27122", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27123() As String
            Get
                Return ResourceManager.GetString("R27123", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27124() As String
            Get
                Return ResourceManager.GetString("R27124", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27125() As String
            Get
                Return ResourceManager.GetString("R27125", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27126() As String
            Get
                Return ResourceManager.GetString("R27126", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27127() As String
            Get
                Return ResourceManager.GetString("R27127", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27128() As String
            Get
                Return ResourceManager.GetString("R27128", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27129() As String
            Get
                Return ResourceManager.GetString("R27129", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2713() As String
            Get
                Return ResourceManager.GetString("R2713", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27130() As String
            Get
                Return ResourceManager.GetString("R27130", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27131() As String
            Get
                Return ResourceManager.GetString("R27131", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27132() As String
            Get
                Return ResourceManager.GetString("R27132", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27133() As String
            Get
                Return ResourceManager.GetString("R27133", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27134() As String
            Get
                Return ResourceManager.GetString("R27134", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27135() As String
            Get
                Return ResourceManager.GetString("R27135", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27136() As String
            Get
                Return ResourceManager.GetString("R27136", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27137() As String
            Get
                Return ResourceManager.GetString("R27137", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27138() As String
            Get
                Return ResourceManager.GetString("R27138", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27139() As String
            Get
                Return ResourceManager.GetString("R27139", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27140() As String
            Get
                Return ResourceManager.GetString("R27140", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27141() As String
            Get
                Return ResourceManager.GetString("R27141", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2714() As String
            Get
                Return ResourceManager.GetString("R2714", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2715() As String
            Get
                Return ResourceManager.GetString("R2715", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2716() As String
            Get
                Return ResourceManager.GetString("R2716", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2717() As String
            Get
                Return ResourceManager.GetString("R2717", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2718() As String
            Get
                Return ResourceManager.GetString("R2718", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2719() As String
            Get
                Return ResourceManager.GetString("R2719", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2720() As String
            Get
                Return ResourceManager.GetString("R2720", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27200() As String
            Get
                Return ResourceManager.GetString("R27200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27201() As String
            Get
                Return ResourceManager.GetString("R27201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27202() As String
            Get
                Return ResourceManager.GetString("R27202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27203() As String
            Get
                Return ResourceManager.GetString("R27203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27204() As String
            Get
                Return ResourceManager.GetString("R27204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27205() As String
            Get
                Return ResourceManager.GetString("R27205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27206() As String
            Get
                Return ResourceManager.GetString("R27206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27207() As String
            Get
                Return ResourceManager.GetString("R27207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27208() As String
            Get
                Return ResourceManager.GetString("R27208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27209() As String
            Get
                Return ResourceManager.GetString("R27209", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2721() As String
            Get
                Return ResourceManager.GetString("R2721", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27210() As String
            Get
                Return ResourceManager.GetString("R27210", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27211() As String
            Get
                Return ResourceManager.GetString("R27211", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27212() As String
            Get
                Return ResourceManager.GetString("R27212", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27213() As String
            Get
                Return ResourceManager.GetString("R27213", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27214() As String
            Get
                Return ResourceManager.GetString("R27214", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27215() As String
            Get
                Return ResourceManager.GetString("R27215", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27216() As String
            Get
                Return ResourceManager.GetString("R27216", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27217() As String
            Get
                Return ResourceManager.GetString("R27217", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27218() As String
            Get
                Return ResourceManager.GetString("R27218", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27219() As String
            Get
                Return ResourceManager.GetString("R27219", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2722() As String
            Get
                Return ResourceManager.GetString("R2722", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27220() As String
            Get
                Return ResourceManager.GetString("R27220", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27221() As String
            Get
                Return ResourceManager.GetString("R27221", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27222() As String
            Get
                Return ResourceManager.GetString("R27222", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27223() As String
            Get
                Return ResourceManager.GetString("R27223", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27224() As String
            Get
                Return ResourceManager.GetString("R27224", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27225() As String
            Get
                Return ResourceManager.GetString("R27225", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27226() As String
            Get
                Return ResourceManager.GetString("R27226", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27227() As String
            Get
                Return ResourceManager.GetString("R27227", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27228() As String
            Get
                Return ResourceManager.GetString("R27228", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27229() As String
            Get
                Return ResourceManager.GetString("R27229", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2723() As String
            Get
                Return ResourceManager.GetString("R2723", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27230() As String
            Get
                Return ResourceManager.GetString("R27230", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27231() As String
            Get
                Return ResourceManager.GetString("R27231", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27232() As String
            Get
                Return ResourceManager.GetString("R27232", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27233() As String
            Get
                Return ResourceManager.GetString("R27233", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27234() As String
            Get
                Return ResourceManager.GetString("R27234", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27235() As String
            Get
                Return ResourceManager.GetString("R27235", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27236() As String
            Get
                Return ResourceManager.GetString("R27236", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27237() As String
            Get
                Return ResourceManager.GetString("R27237", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27238() As String
            Get
                Return ResourceManager.GetString("R27238", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27239() As String
            Get
                Return ResourceManager.GetString("R27239", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27240() As String
            Get
                Return ResourceManager.GetString("R27240", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27241() As String
            Get
                Return ResourceManager.GetString("R27241", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27242() As String
            Get
                Return ResourceManager.GetString("R27242", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27500() As String
            Get
                Return ResourceManager.GetString("R27500", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27501() As String
            Get
                Return ResourceManager.GetString("R27501", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27502() As String
            Get
                Return ResourceManager.GetString("R27502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27503() As String
            Get
                Return ResourceManager.GetString("R27503", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27504() As String
            Get
                Return ResourceManager.GetString("R27504", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27505() As String
            Get
                Return ResourceManager.GetString("R27505", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27506() As String
            Get
                Return ResourceManager.GetString("R27506", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27507() As String
            Get
                Return ResourceManager.GetString("R27507", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27508() As String
            Get
                Return ResourceManager.GetString("R27508", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27509() As String
            Get
                Return ResourceManager.GetString("R27509", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27510() As String
            Get
                Return ResourceManager.GetString("R27510", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27511() As String
            Get
                Return ResourceManager.GetString("R27511", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27512() As String
            Get
                Return ResourceManager.GetString("R27512", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27513() As String
            Get
                Return ResourceManager.GetString("R27513", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27514() As String
            Get
                Return ResourceManager.GetString("R27514", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27515() As String
            Get
                Return ResourceManager.GetString("R27515", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27516() As String
            Get
                Return ResourceManager.GetString("R27516", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27517() As String
            Get
                Return ResourceManager.GetString("R27517", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27518() As String
            Get
                Return ResourceManager.GetString("R27518", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27519() As String
            Get
                Return ResourceManager.GetString("R27519", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27520() As String
            Get
                Return ResourceManager.GetString("R27520", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27521() As String
            Get
                Return ResourceManager.GetString("R27521", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27522() As String
            Get
                Return ResourceManager.GetString("R27522", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27523() As String
            Get
                Return ResourceManager.GetString("R27523", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27524() As String
            Get
                Return ResourceManager.GetString("R27524", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27525() As String
            Get
                Return ResourceManager.GetString("R27525", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27526() As String
            Get
                Return ResourceManager.GetString("R27526", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27527() As String
            Get
                Return ResourceManager.GetString("R27527", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27528() As String
            Get
                Return ResourceManager.GetString("R27528", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27529() As String
            Get
                Return ResourceManager.GetString("R27529", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27530() As String
            Get
                Return ResourceManager.GetString("R27530", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27531() As String
            Get
                Return ResourceManager.GetString("R27531", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27532() As String
            Get
                Return ResourceManager.GetString("R27532", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27533() As String
            Get
                Return ResourceManager.GetString("R27533", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27534() As String
            Get
                Return ResourceManager.GetString("R27534", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27535() As String
            Get
                Return ResourceManager.GetString("R27535", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27536() As String
            Get
                Return ResourceManager.GetString("R27536", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27537() As String
            Get
                Return ResourceManager.GetString("R27537", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27538() As String
            Get
                Return ResourceManager.GetString("R27538", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27539() As String
            Get
                Return ResourceManager.GetString("R27539", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27540() As String
            Get
                Return ResourceManager.GetString("R27540", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27541() As String
            Get
                Return ResourceManager.GetString("R27541", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27542() As String
            Get
                Return ResourceManager.GetString("R27542", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27543() As String
            Get
                Return ResourceManager.GetString("R27543", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27544() As String
            Get
                Return ResourceManager.GetString("R27544", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27545() As String
            Get
                Return ResourceManager.GetString("R27545", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27546() As String
            Get
                Return ResourceManager.GetString("R27546", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27547() As String
            Get
                Return ResourceManager.GetString("R27547", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27600() As String
            Get
                Return ResourceManager.GetString("R27600", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27601() As String
            Get
                Return ResourceManager.GetString("R27601", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27602() As String
            Get
                Return ResourceManager.GetString("R27602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27603() As String
            Get
                Return ResourceManager.GetString("R27603", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27604() As String
            Get
                Return ResourceManager.GetString("R27604", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27605() As String
            Get
                Return ResourceManager.GetString("R27605", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27606() As String
            Get
                Return ResourceManager.GetString("R27606", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27607() As String
            Get
                Return ResourceManager.GetString("R27607", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27608() As String
            Get
                Return ResourceManager.GetString("R27608", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27609() As String
            Get
                Return ResourceManager.GetString("R27609", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27610() As String
            Get
                Return ResourceManager.GetString("R27610", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27611() As String
            Get
                Return ResourceManager.GetString("R27611", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27612() As String
            Get
                Return ResourceManager.GetString("R27612", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27613() As String
            Get
                Return ResourceManager.GetString("R27613", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27614() As String
            Get
                Return ResourceManager.GetString("R27614", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27615() As String
            Get
                Return ResourceManager.GetString("R27615", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27616() As String
            Get
                Return ResourceManager.GetString("R27616", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27617() As String
            Get
                Return ResourceManager.GetString("R27617", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27618() As String
            Get
                Return ResourceManager.GetString("R27618", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27619() As String
            Get
                Return ResourceManager.GetString("R27619", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27620() As String
            Get
                Return ResourceManager.GetString("R27620", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27621() As String
            Get
                Return ResourceManager.GetString("R27621", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27622() As String
            Get
                Return ResourceManager.GetString("R27622", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27623() As String
            Get
                Return ResourceManager.GetString("R27623", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27624() As String
            Get
                Return ResourceManager.GetString("R27624", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27625() As String
            Get
                Return ResourceManager.GetString("R27625", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27626() As String
            Get
                Return ResourceManager.GetString("R27626", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27627() As String
            Get
                Return ResourceManager.GetString("R27627", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27628() As String
            Get
                Return ResourceManager.GetString("R27628", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27629() As String
            Get
                Return ResourceManager.GetString("R27629", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27630() As String
            Get
                Return ResourceManager.GetString("R27630", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27631() As String
            Get
                Return ResourceManager.GetString("R27631", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27632() As String
            Get
                Return ResourceManager.GetString("R27632", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27633() As String
            Get
                Return ResourceManager.GetString("R27633", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27634() As String
            Get
                Return ResourceManager.GetString("R27634", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27635() As String
            Get
                Return ResourceManager.GetString("R27635", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27636() As String
            Get
                Return ResourceManager.GetString("R27636", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27637() As String
            Get
                Return ResourceManager.GetString("R27637", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27638() As String
            Get
                Return ResourceManager.GetString("R27638", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27639() As String
            Get
                Return ResourceManager.GetString("R27639", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27640() As String
            Get
                Return ResourceManager.GetString("R27640", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27641() As String
            Get
                Return ResourceManager.GetString("R27641", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
