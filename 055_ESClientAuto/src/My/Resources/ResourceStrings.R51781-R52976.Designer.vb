Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    Partial Friend Class ResourceStrings
        
        Friend Shared ReadOnly Property R51781() As String
            Get
                Return ResourceManager.GetString("R51781", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51782() As String
            Get
                Return ResourceManager.GetString("R51782", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51783() As String
            Get
                Return ResourceManager.GetString("R51783", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51784() As String
            Get
                Return ResourceManager.GetString("R51784", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51785() As String
            Get
                Return ResourceManager.GetString("R51785", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51786() As String
            Get
                Return ResourceManager.GetString("R51786", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51800() As String
            Get
                Return ResourceManager.GetString("R51800", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51801() As String
            Get
                Return ResourceManager.GetString("R51801", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51802() As String
            Get
                Return ResourceManager.GetString("R51802", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51803() As String
            Get
                Return ResourceManager.GetString("R51803", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51804() As String
            Get
                Return ResourceManager.GetString("R51804", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51805() As String
            Get
                Return ResourceManager.GetString("R51805", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51806() As String
            Get
                Return ResourceManager.GetString("R51806", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51807() As String
            Get
                Return ResourceManager.GetString("R51807", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51808() As String
            Get
                Return ResourceManager.GetString("R51808", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51809() As String
            Get
                Return ResourceManager.GetString("R51809", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51810() As String
            Get
                Return ResourceManager.GetString("R51810", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51811() As String
            Get
                Return ResourceManager.GetString("R51811", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51812() As String
            Get
                Return ResourceManager.GetString("R51812", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51813() As String
            Get
                Return ResourceManager.GetString("R51813", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51814() As String
            Get
                Return ResourceManager.GetString("R51814", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51815() As String
            Get
                Return ResourceManager.GetString("R51815", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51816() As String
            Get
                Return ResourceManager.GetString("R51816", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51817() As String
            Get
                Return ResourceManager.GetString("R51817", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51818() As String
            Get
                Return ResourceManager.GetString("R51818", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51819() As String
            Get
                Return ResourceManager.GetString("R51819", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51820() As String
            Get
                Return ResourceManager.GetString("R51820", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51821() As String
            Get
                Return ResourceManager.GetString("R51821", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51822() As String
            Get
                Return ResourceManager.GetString("R51822", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51823() As String
            Get
                Return ResourceManager.GetString("R51823", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51824() As String
            Get
                Return ResourceManager.GetString("R51824", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51825() As String
            Get
                Return ResourceManager.GetString("R51825", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51826() As String
            Get
                Return ResourceManager.GetString("R51826", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51827() As String
            Get
                Return ResourceManager.GetString("R51827", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51828() As String
            Get
                Return ResourceManager.GetString("R51828", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51829() As String
            Get
                Return ResourceManager.GetString("R51829", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51830() As String
            Get
                Return ResourceManager.GetString("R51830", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51831() As String
            Get
                Return ResourceManager.GetString("R51831", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51832() As String
            Get
                Return ResourceManager.GetString("R51832", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51833() As String
            Get
                Return ResourceManager.GetString("R51833", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51834() As String
            Get
                Return ResourceManager.GetString("R51834", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51835() As String
            Get
                Return ResourceManager.GetString("R51835", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51836() As String
            Get
                Return ResourceManager.GetString("R51836", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51837() As String
            Get
                Return ResourceManager.GetString("R51837", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51838() As String
            Get
                Return ResourceManager.GetString("R51838", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51839() As String
            Get
                Return ResourceManager.GetString("R51839", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51840() As String
            Get
                Return ResourceManager.GetString("R51840", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51900() As String
            Get
                Return ResourceManager.GetString("R51900", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51902() As String
            Get
                Return ResourceManager.GetString("R51902", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51903() As String
            Get
                Return ResourceManager.GetString("R51903", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51904() As String
            Get
                Return ResourceManager.GetString("R51904", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51905() As String
            Get
                Return ResourceManager.GetString("R51905", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51906() As String
            Get
                Return ResourceManager.GetString("R51906", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51907() As String
            Get
                Return ResourceManager.GetString("R51907", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51908() As String
            Get
                Return ResourceManager.GetString("R51908", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51909() As String
            Get
                Return ResourceManager.GetString("R51909", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51910() As String
            Get
                Return ResourceManager.GetString("R51910", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R51911() As String
            Get
                Return ResourceManager.GetString("R51911", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52() As String
            Get
                Return ResourceManager.GetString("R52", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52000() As String
            Get
                Return ResourceManager.GetString("R52000", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52002() As String
            Get
                Return ResourceManager.GetString("R52002", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52003() As String
            Get
                Return ResourceManager.GetString("R52003", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52004() As String
            Get
                Return ResourceManager.GetString("R52004", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52005() As String
            Get
                Return ResourceManager.GetString("R52005", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52006() As String
            Get
                Return ResourceManager.GetString("R52006", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52007() As String
            Get
                Return ResourceManager.GetString("R52007", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52008() As String
            Get
                Return ResourceManager.GetString("R52008", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52009() As String
            Get
                Return ResourceManager.GetString("R52009", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52010() As String
            Get
                Return ResourceManager.GetString("R52010", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52011() As String
            Get
                Return ResourceManager.GetString("R52011", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52101() As String
            Get
                Return ResourceManager.GetString("R52101", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52102() As String
            Get
                Return ResourceManager.GetString("R52102", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52103() As String
            Get
                Return ResourceManager.GetString("R52103", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52104() As String
            Get
                Return ResourceManager.GetString("R52104", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52105() As String
            Get
                Return ResourceManager.GetString("R52105", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52201() As String
            Get
                Return ResourceManager.GetString("R52201", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52202() As String
            Get
                Return ResourceManager.GetString("R52202", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52203() As String
            Get
                Return ResourceManager.GetString("R52203", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52204() As String
            Get
                Return ResourceManager.GetString("R52204", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52205() As String
            Get
                Return ResourceManager.GetString("R52205", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52206() As String
            Get
                Return ResourceManager.GetString("R52206", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52207() As String
            Get
                Return ResourceManager.GetString("R52207", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52208() As String
            Get
                Return ResourceManager.GetString("R52208", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52209() As String
            Get
                Return ResourceManager.GetString("R52209", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52210() As String
            Get
                Return ResourceManager.GetString("R52210", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52211() As String
            Get
                Return ResourceManager.GetString("R52211", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52212() As String
            Get
                Return ResourceManager.GetString("R52212", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52213() As String
            Get
                Return ResourceManager.GetString("R52213", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52214() As String
            Get
                Return ResourceManager.GetString("R52214", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52215() As String
            Get
                Return ResourceManager.GetString("R52215", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52216() As String
            Get
                Return ResourceManager.GetString("R52216", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52217() As String
            Get
                Return ResourceManager.GetString("R52217", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52218() As String
            Get
                Return ResourceManager.GetString("R52218", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52219() As String
            Get
                Return ResourceManager.GetString("R52219", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52220() As String
            Get
                Return ResourceManager.GetString("R52220", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52221() As String
            Get
                Return ResourceManager.GetString("R52221", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52222() As String
            Get
                Return ResourceManager.GetString("R52222", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52223() As String
            Get
                Return ResourceManager.GetString("R52223", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52224() As String
            Get
                Return ResourceManager.GetString("R52224", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52225() As String
            Get
                Return ResourceManager.GetString("R52225", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52226() As String
            Get
                Return ResourceManager.GetString("R52226", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52227() As String
            Get
                Return ResourceManager.GetString("R52227", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52228() As String
            Get
                Return ResourceManager.GetString("R52228", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52229() As String
            Get
                Return ResourceManager.GetString("R52229", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52230() As String
            Get
                Return ResourceManager.GetString("R52230", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52301() As String
            Get
                Return ResourceManager.GetString("R52301", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52302() As String
            Get
                Return ResourceManager.GetString("R52302", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52303() As String
            Get
                Return ResourceManager.GetString("R52303", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52304() As String
            Get
                Return ResourceManager.GetString("R52304", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52305() As String
            Get
                Return ResourceManager.GetString("R52305", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52306() As String
            Get
                Return ResourceManager.GetString("R52306", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52307() As String
            Get
                Return ResourceManager.GetString("R52307", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52308() As String
            Get
                Return ResourceManager.GetString("R52308", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52309() As String
            Get
                Return ResourceManager.GetString("R52309", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52310() As String
            Get
                Return ResourceManager.GetString("R52310", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52311() As String
            Get
                Return ResourceManager.GetString("R52311", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52312() As String
            Get
                Return ResourceManager.GetString("R52312", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52313() As String
            Get
                Return ResourceManager.GetString("R52313", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52314() As String
            Get
                Return ResourceManager.GetString("R52314", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52315() As String
            Get
                Return ResourceManager.GetString("R52315", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52316() As String
            Get
                Return ResourceManager.GetString("R52316", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52317() As String
            Get
                Return ResourceManager.GetString("R52317", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52318() As String
            Get
                Return ResourceManager.GetString("R52318", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52319() As String
            Get
                Return ResourceManager.GetString("R52319", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52320() As String
            Get
                Return ResourceManager.GetString("R52320", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52321() As String
            Get
                Return ResourceManager.GetString("R52321", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52400() As String
            Get
                Return ResourceManager.GetString("R52400", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52401() As String
            Get
                Return ResourceManager.GetString("R52401", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52402() As String
            Get
                Return ResourceManager.GetString("R52402", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52403() As String
            Get
                Return ResourceManager.GetString("R52403", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52404() As String
            Get
                Return ResourceManager.GetString("R52404", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52405() As String
            Get
                Return ResourceManager.GetString("R52405", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52406() As String
            Get
                Return ResourceManager.GetString("R52406", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52407() As String
            Get
                Return ResourceManager.GetString("R52407", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52408() As String
            Get
                Return ResourceManager.GetString("R52408", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52409() As String
            Get
                Return ResourceManager.GetString("R52409", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52410() As String
            Get
                Return ResourceManager.GetString("R52410", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52411() As String
            Get
                Return ResourceManager.GetString("R52411", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52412() As String
            Get
                Return ResourceManager.GetString("R52412", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52413() As String
            Get
                Return ResourceManager.GetString("R52413", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52414() As String
            Get
                Return ResourceManager.GetString("R52414", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52415() As String
            Get
                Return ResourceManager.GetString("R52415", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52416() As String
            Get
                Return ResourceManager.GetString("R52416", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52417() As String
            Get
                Return ResourceManager.GetString("R52417", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52418() As String
            Get
                Return ResourceManager.GetString("R52418", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52419() As String
            Get
                Return ResourceManager.GetString("R52419", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52420() As String
            Get
                Return ResourceManager.GetString("R52420", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52421() As String
            Get
                Return ResourceManager.GetString("R52421", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52422() As String
            Get
                Return ResourceManager.GetString("R52422", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52423() As String
            Get
                Return ResourceManager.GetString("R52423", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52424() As String
            Get
                Return ResourceManager.GetString("R52424", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52425() As String
            Get
                Return ResourceManager.GetString("R52425", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52426() As String
            Get
                Return ResourceManager.GetString("R52426", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52427() As String
            Get
                Return ResourceManager.GetString("R52427", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52428() As String
            Get
                Return ResourceManager.GetString("R52428", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52429() As String
            Get
                Return ResourceManager.GetString("R52429", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52430() As String
            Get
                Return ResourceManager.GetString("R52430", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52431() As String
            Get
                Return ResourceManager.GetString("R52431", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52432() As String
            Get
                Return ResourceManager.GetString("R52432", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52433() As String
            Get
                Return ResourceManager.GetString("R52433", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52434() As String
            Get
                Return ResourceManager.GetString("R52434", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52435() As String
            Get
                Return ResourceManager.GetString("R52435", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52436() As String
            Get
                Return ResourceManager.GetString("R52436", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52437() As String
            Get
                Return ResourceManager.GetString("R52437", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52438() As String
            Get
                Return ResourceManager.GetString("R52438", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52439() As String
            Get
                Return ResourceManager.GetString("R52439", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52440() As String
            Get
                Return ResourceManager.GetString("R52440", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52441() As String
            Get
                Return ResourceManager.GetString("R52441", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52442() As String
            Get
                Return ResourceManager.GetString("R52442", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52443() As String
            Get
                Return ResourceManager.GetString("R52443", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52444() As String
            Get
                Return ResourceManager.GetString("R52444", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52445() As String
            Get
                Return ResourceManager.GetString("R52445", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52446() As String
            Get
                Return ResourceManager.GetString("R52446", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52447() As String
            Get
                Return ResourceManager.GetString("R52447", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52448() As String
            Get
                Return ResourceManager.GetString("R52448", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52449() As String
            Get
                Return ResourceManager.GetString("R52449", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52450() As String
            Get
                Return ResourceManager.GetString("R52450", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52451() As String
            Get
                Return ResourceManager.GetString("R52451", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52452() As String
            Get
                Return ResourceManager.GetString("R52452", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52453() As String
            Get
                Return ResourceManager.GetString("R52453", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52454() As String
            Get
                Return ResourceManager.GetString("R52454", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52455() As String
            Get
                Return ResourceManager.GetString("R52455", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52456() As String
            Get
                Return ResourceManager.GetString("R52456", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52457() As String
            Get
                Return ResourceManager.GetString("R52457", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52458() As String
            Get
                Return ResourceManager.GetString("R52458", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52459() As String
            Get
                Return ResourceManager.GetString("R52459", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52460() As String
            Get
                Return ResourceManager.GetString("R52460", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52461() As String
            Get
                Return ResourceManager.GetString("R52461", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52500() As String
            Get
                Return ResourceManager.GetString("R52500", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52501() As String
            Get
                Return ResourceManager.GetString("R52501", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52502() As String
            Get
                Return ResourceManager.GetString("R52502", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52503() As String
            Get
                Return ResourceManager.GetString("R52503", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52504() As String
            Get
                Return ResourceManager.GetString("R52504", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52505() As String
            Get
                Return ResourceManager.GetString("R52505", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52506() As String
            Get
                Return ResourceManager.GetString("R52506", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52507() As String
            Get
                Return ResourceManager.GetString("R52507", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52508() As String
            Get
                Return ResourceManager.GetString("R52508", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52509() As String
            Get
                Return ResourceManager.GetString("R52509", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52510() As String
            Get
                Return ResourceManager.GetString("R52510", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52511() As String
            Get
                Return ResourceManager.GetString("R52511", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52512() As String
            Get
                Return ResourceManager.GetString("R52512", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52513() As String
            Get
                Return ResourceManager.GetString("R52513", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52514() As String
            Get
                Return ResourceManager.GetString("R52514", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52515() As String
            Get
                Return ResourceManager.GetString("R52515", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52516() As String
            Get
                Return ResourceManager.GetString("R52516", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52517() As String
            Get
                Return ResourceManager.GetString("R52517", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52518() As String
            Get
                Return ResourceManager.GetString("R52518", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52519() As String
            Get
                Return ResourceManager.GetString("R52519", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52520() As String
            Get
                Return ResourceManager.GetString("R52520", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52900() As String
            Get
                Return ResourceManager.GetString("R52900", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52901() As String
            Get
                Return ResourceManager.GetString("R52901", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52902() As String
            Get
                Return ResourceManager.GetString("R52902", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52903() As String
            Get
                Return ResourceManager.GetString("R52903", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52904() As String
            Get
                Return ResourceManager.GetString("R52904", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52905() As String
            Get
                Return ResourceManager.GetString("R52905", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52906() As String
            Get
                Return ResourceManager.GetString("R52906", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52907() As String
            Get
                Return ResourceManager.GetString("R52907", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52908() As String
            Get
                Return ResourceManager.GetString("R52908", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52909() As String
            Get
                Return ResourceManager.GetString("R52909", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52910() As String
            Get
                Return ResourceManager.GetString("R52910", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52911() As String
            Get
                Return ResourceManager.GetString("R52911", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52912() As String
            Get
                Return ResourceManager.GetString("R52912", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52913() As String
            Get
                Return ResourceManager.GetString("R52913", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52914() As String
            Get
                Return ResourceManager.GetString("R52914", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52915() As String
            Get
                Return ResourceManager.GetString("R52915", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52916() As String
            Get
                Return ResourceManager.GetString("R52916", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52917() As String
            Get
                Return ResourceManager.GetString("R52917", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52918() As String
            Get
                Return ResourceManager.GetString("R52918", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52919() As String
            Get
                Return ResourceManager.GetString("R52919", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52920() As String
            Get
                Return ResourceManager.GetString("R52920", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52921() As String
            Get
                Return ResourceManager.GetString("R52921", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52922() As String
            Get
                Return ResourceManager.GetString("R52922", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52923() As String
            Get
                Return ResourceManager.GetString("R52923", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52924() As String
            Get
                Return ResourceManager.GetString("R52924", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52925() As String
            Get
                Return ResourceManager.GetString("R52925", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52926() As String
            Get
                Return ResourceManager.GetString("R52926", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52927() As String
            Get
                Return ResourceManager.GetString("R52927", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52928() As String
            Get
                Return ResourceManager.GetString("R52928", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52929() As String
            Get
                Return ResourceManager.GetString("R52929", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52930() As String
            Get
                Return ResourceManager.GetString("R52930", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52931() As String
            Get
                Return ResourceManager.GetString("R52931", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52932() As String
            Get
                Return ResourceManager.GetString("R52932", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52933() As String
            Get
                Return ResourceManager.GetString("R52933", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52934() As String
            Get
                Return ResourceManager.GetString("R52934", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52935() As String
            Get
                Return ResourceManager.GetString("R52935", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52936() As String
            Get
                Return ResourceManager.GetString("R52936", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52937() As String
            Get
                Return ResourceManager.GetString("R52937", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52938() As String
            Get
                Return ResourceManager.GetString("R52938", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52939() As String
            Get
                Return ResourceManager.GetString("R52939", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52940() As String
            Get
                Return ResourceManager.GetString("R52940", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52941() As String
            Get
                Return ResourceManager.GetString("R52941", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52942() As String
            Get
                Return ResourceManager.GetString("R52942", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52943() As String
            Get
                Return ResourceManager.GetString("R52943", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52944() As String
            Get
                Return ResourceManager.GetString("R52944", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52945() As String
            Get
                Return ResourceManager.GetString("R52945", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52946() As String
            Get
                Return ResourceManager.GetString("R52946", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52947() As String
            Get
                Return ResourceManager.GetString("R52947", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52948() As String
            Get
                Return ResourceManager.GetString("R52948", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52949() As String
            Get
                Return ResourceManager.GetString("R52949", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52950() As String
            Get
                Return ResourceManager.GetString("R52950", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52951() As String
            Get
                Return ResourceManager.GetString("R52951", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52952() As String
            Get
                Return ResourceManager.GetString("R52952", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52953() As String
            Get
                Return ResourceManager.GetString("R52953", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52954() As String
            Get
                Return ResourceManager.GetString("R52954", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52955() As String
            Get
                Return ResourceManager.GetString("R52955", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52956() As String
            Get
                Return ResourceManager.GetString("R52956", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52957() As String
            Get
                Return ResourceManager.GetString("R52957", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52958() As String
            Get
                Return ResourceManager.GetString("R52958", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52959() As String
            Get
                Return ResourceManager.GetString("R52959", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52960() As String
            Get
                Return ResourceManager.GetString("R52960", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52961() As String
            Get
                Return ResourceManager.GetString("R52961", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52962() As String
            Get
                Return ResourceManager.GetString("R52962", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52963() As String
            Get
                Return ResourceManager.GetString("R52963", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52964() As String
            Get
                Return ResourceManager.GetString("R52964", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52965() As String
            Get
                Return ResourceManager.GetString("R52965", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52966() As String
            Get
                Return ResourceManager.GetString("R52966", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52967() As String
            Get
                Return ResourceManager.GetString("R52967", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52968() As String
            Get
                Return ResourceManager.GetString("R52968", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52969() As String
            Get
                Return ResourceManager.GetString("R52969", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52970() As String
            Get
                Return ResourceManager.GetString("R52970", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52971() As String
            Get
                Return ResourceManager.GetString("R52971", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52972() As String
            Get
                Return ResourceManager.GetString("R52972", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52973() As String
            Get
                Return ResourceManager.GetString("R52973", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52974() As String
            Get
                Return ResourceManager.GetString("R52974", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52975() As String
            Get
                Return ResourceManager.GetString("R52975", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property R52976() As String
            Get
                Return ResourceManager.GetString("R52976", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
