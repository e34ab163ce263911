Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    Partial Friend Class ResourceStrings
        
        Friend Shared ReadOnly Property R52977() As String
            Get
                Return ResourceManager.GetString("R52977", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52978() As String
            Get
                Return ResourceManager.GetString("R52978", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52979() As String
            Get
                Return ResourceManager.GetString("R52979", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52980() As String
            Get
                Return ResourceManager.GetString("R52980", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52981() As String
            Get
                Return ResourceManager.GetString("R52981", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52982() As String
            Get
                Return ResourceManager.GetString("R52982", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52983() As String
            Get
                Return ResourceManager.GetString("R52983", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52984() As String
            Get
                Return ResourceManager.GetString("R52984", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52985() As String
            Get
                Return ResourceManager.GetString("R52985", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52986() As String
            Get
                Return ResourceManager.GetString("R52986", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52987() As String
            Get
                Return ResourceManager.GetString("R52987", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52988() As String
            Get
                Return ResourceManager.GetString("R52988", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52989() As String
            Get
                Return ResourceManager.GetString("R52989", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52990() As String
            Get
                Return ResourceManager.GetString("R52990", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52991() As String
            Get
                Return ResourceManager.GetString("R52991", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52992() As String
            Get
                Return ResourceManager.GetString("R52992", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52993() As String
            Get
                Return ResourceManager.GetString("R52993", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52994() As String
            Get
                Return ResourceManager.GetString("R52994", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52995() As String
            Get
                Return ResourceManager.GetString("R52995", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52996() As String
            Get
                Return ResourceManager.GetString("R52996", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52997() As String
            Get
                Return ResourceManager.GetString("R52997", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52998() As String
            Get
                Return ResourceManager.GetString("R52998", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52999() As String
            Get
                Return ResourceManager.GetString("R52999", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53() As String
            Get
                Return ResourceManager.GetString("R53", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53000() As String
            Get
                Return ResourceManager.GetString("R53000", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53001() As String
            Get
                Return ResourceManager.GetString("R53001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53002() As String
            Get
                Return ResourceManager.GetString("R53002", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53003() As String
            Get
                Return ResourceManager.GetString("R53003", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53004() As String
            Get
                Return ResourceManager.GetString("R53004", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53005() As String
            Get
                Return ResourceManager.GetString("R53005", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53006() As String
            Get
                Return ResourceManager.GetString("R53006", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53007() As String
            Get
                Return ResourceManager.GetString("R53007", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53008() As String
            Get
                Return ResourceManager.GetString("R53008", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53009() As String
            Get
                Return ResourceManager.GetString("R53009", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53010() As String
            Get
                Return ResourceManager.GetString("R53010", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53011() As String
            Get
                Return ResourceManager.GetString("R53011", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53012() As String
            Get
                Return ResourceManager.GetString("R53012", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53013() As String
            Get
                Return ResourceManager.GetString("R53013", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53014() As String
            Get
                Return ResourceManager.GetString("R53014", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53500() As String
            Get
                Return ResourceManager.GetString("R53500", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53501() As String
            Get
                Return ResourceManager.GetString("R53501", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53502() As String
            Get
                Return ResourceManager.GetString("R53502", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53503() As String
            Get
                Return ResourceManager.GetString("R53503", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53504() As String
            Get
                Return ResourceManager.GetString("R53504", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53505() As String
            Get
                Return ResourceManager.GetString("R53505", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53506() As String
            Get
                Return ResourceManager.GetString("R53506", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53507() As String
            Get
                Return ResourceManager.GetString("R53507", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53508() As String
            Get
                Return ResourceManager.GetString("R53508", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53509() As String
            Get
                Return ResourceManager.GetString("R53509", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53510() As String
            Get
                Return ResourceManager.GetString("R53510", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53511() As String
            Get
                Return ResourceManager.GetString("R53511", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53512() As String
            Get
                Return ResourceManager.GetString("R53512", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53513() As String
            Get
                Return ResourceManager.GetString("R53513", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53514() As String
            Get
                Return ResourceManager.GetString("R53514", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53515() As String
            Get
                Return ResourceManager.GetString("R53515", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53516() As String
            Get
                Return ResourceManager.GetString("R53516", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53517() As String
            Get
                Return ResourceManager.GetString("R53517", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53518() As String
            Get
                Return ResourceManager.GetString("R53518", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53519() As String
            Get
                Return ResourceManager.GetString("R53519", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53520() As String
            Get
                Return ResourceManager.GetString("R53520", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53521() As String
            Get
                Return ResourceManager.GetString("R53521", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53522() As String
            Get
                Return ResourceManager.GetString("R53522", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53523() As String
            Get
                Return ResourceManager.GetString("R53523", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53524() As String
            Get
                Return ResourceManager.GetString("R53524", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53525() As String
            Get
                Return ResourceManager.GetString("R53525", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53526() As String
            Get
                Return ResourceManager.GetString("R53526", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53527() As String
            Get
                Return ResourceManager.GetString("R53527", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53528() As String
            Get
                Return ResourceManager.GetString("R53528", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53529() As String
            Get
                Return ResourceManager.GetString("R53529", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53530() As String
            Get
                Return ResourceManager.GetString("R53530", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53531() As String
            Get
                Return ResourceManager.GetString("R53531", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53532() As String
            Get
                Return ResourceManager.GetString("R53532", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53533() As String
            Get
                Return ResourceManager.GetString("R53533", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53534() As String
            Get
                Return ResourceManager.GetString("R53534", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53535() As String
            Get
                Return ResourceManager.GetString("R53535", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53536() As String
            Get
                Return ResourceManager.GetString("R53536", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53537() As String
            Get
                Return ResourceManager.GetString("R53537", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53538() As String
            Get
                Return ResourceManager.GetString("R53538", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53539() As String
            Get
                Return ResourceManager.GetString("R53539", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53540() As String
            Get
                Return ResourceManager.GetString("R53540", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53541() As String
            Get
                Return ResourceManager.GetString("R53541", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53542() As String
            Get
                Return ResourceManager.GetString("R53542", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53543() As String
            Get
                Return ResourceManager.GetString("R53543", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53600() As String
            Get
                Return ResourceManager.GetString("R53600", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53601() As String
            Get
                Return ResourceManager.GetString("R53601", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53602() As String
            Get
                Return ResourceManager.GetString("R53602", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53603() As String
            Get
                Return ResourceManager.GetString("R53603", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53604() As String
            Get
                Return ResourceManager.GetString("R53604", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53605() As String
            Get
                Return ResourceManager.GetString("R53605", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53606() As String
            Get
                Return ResourceManager.GetString("R53606", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53607() As String
            Get
                Return ResourceManager.GetString("R53607", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53608() As String
            Get
                Return ResourceManager.GetString("R53608", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53609() As String
            Get
                Return ResourceManager.GetString("R53609", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53610() As String
            Get
                Return ResourceManager.GetString("R53610", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53611() As String
            Get
                Return ResourceManager.GetString("R53611", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53612() As String
            Get
                Return ResourceManager.GetString("R53612", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53613() As String
            Get
                Return ResourceManager.GetString("R53613", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53614() As String
            Get
                Return ResourceManager.GetString("R53614", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53615() As String
            Get
                Return ResourceManager.GetString("R53615", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53616() As String
            Get
                Return ResourceManager.GetString("R53616", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53617() As String
            Get
                Return ResourceManager.GetString("R53617", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53618() As String
            Get
                Return ResourceManager.GetString("R53618", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53619() As String
            Get
                Return ResourceManager.GetString("R53619", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53620() As String
            Get
                Return ResourceManager.GetString("R53620", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53621() As String
            Get
                Return ResourceManager.GetString("R53621", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53622() As String
            Get
                Return ResourceManager.GetString("R53622", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53623() As String
            Get
                Return ResourceManager.GetString("R53623", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53624() As String
            Get
                Return ResourceManager.GetString("R53624", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53625() As String
            Get
                Return ResourceManager.GetString("R53625", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53626() As String
            Get
                Return ResourceManager.GetString("R53626", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53627() As String
            Get
                Return ResourceManager.GetString("R53627", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53628() As String
            Get
                Return ResourceManager.GetString("R53628", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53629() As String
            Get
                Return ResourceManager.GetString("R53629", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53630() As String
            Get
                Return ResourceManager.GetString("R53630", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53631() As String
            Get
                Return ResourceManager.GetString("R53631", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53632() As String
            Get
                Return ResourceManager.GetString("R53632", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53633() As String
            Get
                Return ResourceManager.GetString("R53633", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53634() As String
            Get
                Return ResourceManager.GetString("R53634", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53635() As String
            Get
                Return ResourceManager.GetString("R53635", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53636() As String
            Get
                Return ResourceManager.GetString("R53636", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53637() As String
            Get
                Return ResourceManager.GetString("R53637", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53638() As String
            Get
                Return ResourceManager.GetString("R53638", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53639() As String
            Get
                Return ResourceManager.GetString("R53639", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53640() As String
            Get
                Return ResourceManager.GetString("R53640", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53641() As String
            Get
                Return ResourceManager.GetString("R53641", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53642() As String
            Get
                Return ResourceManager.GetString("R53642", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53643() As String
            Get
                Return ResourceManager.GetString("R53643", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53644() As String
            Get
                Return ResourceManager.GetString("R53644", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53645() As String
            Get
                Return ResourceManager.GetString("R53645", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53646() As String
            Get
                Return ResourceManager.GetString("R53646", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53647() As String
            Get
                Return ResourceManager.GetString("R53647", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53648() As String
            Get
                Return ResourceManager.GetString("R53648", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53649() As String
            Get
                Return ResourceManager.GetString("R53649", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53650() As String
            Get
                Return ResourceManager.GetString("R53650", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53651() As String
            Get
                Return ResourceManager.GetString("R53651", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53652() As String
            Get
                Return ResourceManager.GetString("R53652", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53653() As String
            Get
                Return ResourceManager.GetString("R53653", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53654() As String
            Get
                Return ResourceManager.GetString("R53654", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53900() As String
            Get
                Return ResourceManager.GetString("R53900", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53901() As String
            Get
                Return ResourceManager.GetString("R53901", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53902() As String
            Get
                Return ResourceManager.GetString("R53902", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53903() As String
            Get
                Return ResourceManager.GetString("R53903", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53904() As String
            Get
                Return ResourceManager.GetString("R53904", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53905() As String
            Get
                Return ResourceManager.GetString("R53905", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53906() As String
            Get
                Return ResourceManager.GetString("R53906", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53907() As String
            Get
                Return ResourceManager.GetString("R53907", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53908() As String
            Get
                Return ResourceManager.GetString("R53908", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53909() As String
            Get
                Return ResourceManager.GetString("R53909", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53910() As String
            Get
                Return ResourceManager.GetString("R53910", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53911() As String
            Get
                Return ResourceManager.GetString("R53911", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53912() As String
            Get
                Return ResourceManager.GetString("R53912", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53913() As String
            Get
                Return ResourceManager.GetString("R53913", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53914() As String
            Get
                Return ResourceManager.GetString("R53914", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53915() As String
            Get
                Return ResourceManager.GetString("R53915", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53916() As String
            Get
                Return ResourceManager.GetString("R53916", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53917() As String
            Get
                Return ResourceManager.GetString("R53917", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53918() As String
            Get
                Return ResourceManager.GetString("R53918", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53919() As String
            Get
                Return ResourceManager.GetString("R53919", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53920() As String
            Get
                Return ResourceManager.GetString("R53920", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53921() As String
            Get
                Return ResourceManager.GetString("R53921", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53922() As String
            Get
                Return ResourceManager.GetString("R53922", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53923() As String
            Get
                Return ResourceManager.GetString("R53923", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53924() As String
            Get
                Return ResourceManager.GetString("R53924", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53925() As String
            Get
                Return ResourceManager.GetString("R53925", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53926() As String
            Get
                Return ResourceManager.GetString("R53926", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53927() As String
            Get
                Return ResourceManager.GetString("R53927", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53928() As String
            Get
                Return ResourceManager.GetString("R53928", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53929() As String
            Get
                Return ResourceManager.GetString("R53929", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53930() As String
            Get
                Return ResourceManager.GetString("R53930", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53931() As String
            Get
                Return ResourceManager.GetString("R53931", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53932() As String
            Get
                Return ResourceManager.GetString("R53932", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53933() As String
            Get
                Return ResourceManager.GetString("R53933", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53934() As String
            Get
                Return ResourceManager.GetString("R53934", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53935() As String
            Get
                Return ResourceManager.GetString("R53935", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53936() As String
            Get
                Return ResourceManager.GetString("R53936", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53937() As String
            Get
                Return ResourceManager.GetString("R53937", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53938() As String
            Get
                Return ResourceManager.GetString("R53938", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53939() As String
            Get
                Return ResourceManager.GetString("R53939", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53940() As String
            Get
                Return ResourceManager.GetString("R53940", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53941() As String
            Get
                Return ResourceManager.GetString("R53941", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53942() As String
            Get
                Return ResourceManager.GetString("R53942", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53943() As String
            Get
                Return ResourceManager.GetString("R53943", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53944() As String
            Get
                Return ResourceManager.GetString("R53944", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53945() As String
            Get
                Return ResourceManager.GetString("R53945", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53946() As String
            Get
                Return ResourceManager.GetString("R53946", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53947() As String
            Get
                Return ResourceManager.GetString("R53947", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53948() As String
            Get
                Return ResourceManager.GetString("R53948", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53949() As String
            Get
                Return ResourceManager.GetString("R53949", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53950() As String
            Get
                Return ResourceManager.GetString("R53950", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53951() As String
            Get
                Return ResourceManager.GetString("R53951", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53952() As String
            Get
                Return ResourceManager.GetString("R53952", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53953() As String
            Get
                Return ResourceManager.GetString("R53953", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53954() As String
            Get
                Return ResourceManager.GetString("R53954", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53955() As String
            Get
                Return ResourceManager.GetString("R53955", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53956() As String
            Get
                Return ResourceManager.GetString("R53956", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53957() As String
            Get
                Return ResourceManager.GetString("R53957", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53958() As String
            Get
                Return ResourceManager.GetString("R53958", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53959() As String
            Get
                Return ResourceManager.GetString("R53959", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53960() As String
            Get
                Return ResourceManager.GetString("R53960", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53961() As String
            Get
                Return ResourceManager.GetString("R53961", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53962() As String
            Get
                Return ResourceManager.GetString("R53962", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R53963() As String
            Get
                Return ResourceManager.GetString("R53963", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54() As String
            Get
                Return ResourceManager.GetString("R54", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5400() As String
            Get
                Return ResourceManager.GetString("R5400", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5401() As String
            Get
                Return ResourceManager.GetString("R5401", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5402() As String
            Get
                Return ResourceManager.GetString("R5402", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5403() As String
            Get
                Return ResourceManager.GetString("R5403", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5404() As String
            Get
                Return ResourceManager.GetString("R5404", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5405() As String
            Get
                Return ResourceManager.GetString("R5405", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5406() As String
            Get
                Return ResourceManager.GetString("R5406", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5407() As String
            Get
                Return ResourceManager.GetString("R5407", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5408() As String
            Get
                Return ResourceManager.GetString("R5408", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5409() As String
            Get
                Return ResourceManager.GetString("R5409", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5410() As String
            Get
                Return ResourceManager.GetString("R5410", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5411() As String
            Get
                Return ResourceManager.GetString("R5411", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5412() As String
            Get
                Return ResourceManager.GetString("R5412", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5413() As String
            Get
                Return ResourceManager.GetString("R5413", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5414() As String
            Get
                Return ResourceManager.GetString("R5414", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5416() As String
            Get
                Return ResourceManager.GetString("R5416", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5417() As String
            Get
                Return ResourceManager.GetString("R5417", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5418() As String
            Get
                Return ResourceManager.GetString("R5418", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5419() As String
            Get
                Return ResourceManager.GetString("R5419", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5420() As String
            Get
                Return ResourceManager.GetString("R5420", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54200() As String
            Get
                Return ResourceManager.GetString("R54200", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54201() As String
            Get
                Return ResourceManager.GetString("R54201", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54202() As String
            Get
                Return ResourceManager.GetString("R54202", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54203() As String
            Get
                Return ResourceManager.GetString("R54203", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54204() As String
            Get
                Return ResourceManager.GetString("R54204", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54205() As String
            Get
                Return ResourceManager.GetString("R54205", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54206() As String
            Get
                Return ResourceManager.GetString("R54206", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54207() As String
            Get
                Return ResourceManager.GetString("R54207", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54208() As String
            Get
                Return ResourceManager.GetString("R54208", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54209() As String
            Get
                Return ResourceManager.GetString("R54209", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5421() As String
            Get
                Return ResourceManager.GetString("R5421", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54210() As String
            Get
                Return ResourceManager.GetString("R54210", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54211() As String
            Get
                Return ResourceManager.GetString("R54211", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54212() As String
            Get
                Return ResourceManager.GetString("R54212", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54213() As String
            Get
                Return ResourceManager.GetString("R54213", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5422() As String
            Get
                Return ResourceManager.GetString("R5422", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5423() As String
            Get
                Return ResourceManager.GetString("R5423", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5424() As String
            Get
                Return ResourceManager.GetString("R5424", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R5425() As String
            Get
                Return ResourceManager.GetString("R5425", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54300() As String
            Get
                Return ResourceManager.GetString("R54300", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54301() As String
            Get
                Return ResourceManager.GetString("R54301", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54302() As String
            Get
                Return ResourceManager.GetString("R54302", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54303() As String
            Get
                Return ResourceManager.GetString("R54303", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54304() As String
            Get
                Return ResourceManager.GetString("R54304", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54305() As String
            Get
                Return ResourceManager.GetString("R54305", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54306() As String
            Get
                Return ResourceManager.GetString("R54306", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54307() As String
            Get
                Return ResourceManager.GetString("R54307", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54308() As String
            Get
                Return ResourceManager.GetString("R54308", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54309() As String
            Get
                Return ResourceManager.GetString("R54309", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54310() As String
            Get
                Return ResourceManager.GetString("R54310", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54311() As String
            Get
                Return ResourceManager.GetString("R54311", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54312() As String
            Get
                Return ResourceManager.GetString("R54312", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54313() As String
            Get
                Return ResourceManager.GetString("R54313", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54314() As String
            Get
                Return ResourceManager.GetString("R54314", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54315() As String
            Get
                Return ResourceManager.GetString("R54315", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54316() As String
            Get
                Return ResourceManager.GetString("R54316", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54317() As String
            Get
                Return ResourceManager.GetString("R54317", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54318() As String
            Get
                Return ResourceManager.GetString("R54318", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54319() As String
            Get
                Return ResourceManager.GetString("R54319", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54320() As String
            Get
                Return ResourceManager.GetString("R54320", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54321() As String
            Get
                Return ResourceManager.GetString("R54321", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54322() As String
            Get
                Return ResourceManager.GetString("R54322", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54323() As String
            Get
                Return ResourceManager.GetString("R54323", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54324() As String
            Get
                Return ResourceManager.GetString("R54324", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54325() As String
            Get
                Return ResourceManager.GetString("R54325", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54326() As String
            Get
                Return ResourceManager.GetString("R54326", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54327() As String
            Get
                Return ResourceManager.GetString("R54327", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54328() As String
            Get
                Return ResourceManager.GetString("R54328", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54329() As String
            Get
                Return ResourceManager.GetString("R54329", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54330() As String
            Get
                Return ResourceManager.GetString("R54330", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54331() As String
            Get
                Return ResourceManager.GetString("R54331", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54332() As String
            Get
                Return ResourceManager.GetString("R54332", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54333() As String
            Get
                Return ResourceManager.GetString("R54333", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54334() As String
            Get
                Return ResourceManager.GetString("R54334", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54335() As String
            Get
                Return ResourceManager.GetString("R54335", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54336() As String
            Get
                Return ResourceManager.GetString("R54336", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54337() As String
            Get
                Return ResourceManager.GetString("R54337", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54338() As String
            Get
                Return ResourceManager.GetString("R54338", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54339() As String
            Get
                Return ResourceManager.GetString("R54339", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54340() As String
            Get
                Return ResourceManager.GetString("R54340", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54341() As String
            Get
                Return ResourceManager.GetString("R54341", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54342() As String
            Get
                Return ResourceManager.GetString("R54342", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R54343() As String
            Get
                Return ResourceManager.GetString("R54343", resourceCulture)
            End Get
        End Property
        
    End Class
End Namespace
