Namespace My.Resources

    Partial Friend Class ResourceStrings

        Friend Shared ReadOnly Property R43312() As String
            Get
                Return ResourceManager.GetString("R43312", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43313() As String
            Get
                Return ResourceManager.GetString("R43313", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43314() As String
            Get
                Return ResourceManager.GetString("R43314", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43315() As String
            Get
                Return ResourceManager.GetString("R43315", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43316() As String
            Get
                Return ResourceManager.GetString("R43316", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43317() As String
            Get
                Return ResourceManager.GetString("R43317", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43318() As String
            Get
                Return ResourceManager.GetString("R43318", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43319() As String
            Get
                Return ResourceManager.GetString("R43319", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R43320() As String
            Get
                Return ResourceManager.GetString("R43320", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44() As String
            Get
                Return ResourceManager.GetString("R44", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44123() As String
            Get
                Return ResourceManager.GetString("R44123", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44200() As String
            Get
                Return ResourceManager.GetString("R44200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44201() As String
            Get
                Return ResourceManager.GetString("R44201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44202() As String
            Get
                Return ResourceManager.GetString("R44202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44203() As String
            Get
                Return ResourceManager.GetString("R44203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44204() As String
            Get
                Return ResourceManager.GetString("R44204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44205() As String
            Get
                Return ResourceManager.GetString("R44205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44206() As String
            Get
                Return ResourceManager.GetString("R44206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44207() As String
            Get
                Return ResourceManager.GetString("R44207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44208() As String
            Get
                Return ResourceManager.GetString("R44208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44209() As String
            Get
                Return ResourceManager.GetString("R44209", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44210() As String
            Get
                Return ResourceManager.GetString("R44210", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44211() As String
            Get
                Return ResourceManager.GetString("R44211", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44212() As String
            Get
                Return ResourceManager.GetString("R44212", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44218() As String
            Get
                Return ResourceManager.GetString("R44218", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44219() As String
            Get
                Return ResourceManager.GetString("R44219", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44220() As String
            Get
                Return ResourceManager.GetString("R44220", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44221() As String
            Get
                Return ResourceManager.GetString("R44221", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44222() As String
            Get
                Return ResourceManager.GetString("R44222", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44223() As String
            Get
                Return ResourceManager.GetString("R44223", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44224() As String
            Get
                Return ResourceManager.GetString("R44224", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44226() As String
            Get
                Return ResourceManager.GetString("R44226", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44227() As String
            Get
                Return ResourceManager.GetString("R44227", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44228() As String
            Get
                Return ResourceManager.GetString("R44228", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44229() As String
            Get
                Return ResourceManager.GetString("R44229", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44230() As String
            Get
                Return ResourceManager.GetString("R44230", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44231() As String
            Get
                Return ResourceManager.GetString("R44231", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44232() As String
            Get
                Return ResourceManager.GetString("R44232", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44233() As String
            Get
                Return ResourceManager.GetString("R44233", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44235() As String
            Get
                Return ResourceManager.GetString("R44235", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44236() As String
            Get
                Return ResourceManager.GetString("R44236", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44237() As String
            Get
                Return ResourceManager.GetString("R44237", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44239() As String
            Get
                Return ResourceManager.GetString("R44239", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44240() As String
            Get
                Return ResourceManager.GetString("R44240", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44241() As String
            Get
                Return ResourceManager.GetString("R44241", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44242() As String
            Get
                Return ResourceManager.GetString("R44242", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44400() As String
            Get
                Return ResourceManager.GetString("R44400", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44401() As String
            Get
                Return ResourceManager.GetString("R44401", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44402() As String
            Get
                Return ResourceManager.GetString("R44402", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44404() As String
            Get
                Return ResourceManager.GetString("R44404", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44405() As String
            Get
                Return ResourceManager.GetString("R44405", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44406() As String
            Get
                Return ResourceManager.GetString("R44406", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44407() As String
            Get
                Return ResourceManager.GetString("R44407", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44408() As String
            Get
                Return ResourceManager.GetString("R44408", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44409() As String
            Get
                Return ResourceManager.GetString("R44409", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44410() As String
            Get
                Return ResourceManager.GetString("R44410", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44411() As String
            Get
                Return ResourceManager.GetString("R44411", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44412() As String
            Get
                Return ResourceManager.GetString("R44412", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44413() As String
            Get
                Return ResourceManager.GetString("R44413", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44414() As String
            Get
                Return ResourceManager.GetString("R44414", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44415() As String
            Get
                Return ResourceManager.GetString("R44415", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44416() As String
            Get
                Return ResourceManager.GetString("R44416", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44417() As String
            Get
                Return ResourceManager.GetString("R44417", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44418() As String
            Get
                Return ResourceManager.GetString("R44418", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44419() As String
            Get
                Return ResourceManager.GetString("R44419", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44420() As String
            Get
                Return ResourceManager.GetString("R44420", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44421() As String
            Get
                Return ResourceManager.GetString("R44421", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44422() As String
            Get
                Return ResourceManager.GetString("R44422", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44423() As String
            Get
                Return ResourceManager.GetString("R44423", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44424() As String
            Get
                Return ResourceManager.GetString("R44424", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44425() As String
            Get
                Return ResourceManager.GetString("R44425", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44426() As String
            Get
                Return ResourceManager.GetString("R44426", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44431() As String
            Get
                Return ResourceManager.GetString("R44431", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44433() As String
            Get
                Return ResourceManager.GetString("R44433", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44434() As String
            Get
                Return ResourceManager.GetString("R44434", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44435() As String
            Get
                Return ResourceManager.GetString("R44435", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44436() As String
            Get
                Return ResourceManager.GetString("R44436", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44437() As String
            Get
                Return ResourceManager.GetString("R44437", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44438() As String
            Get
                Return ResourceManager.GetString("R44438", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44439() As String
            Get
                Return ResourceManager.GetString("R44439", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44440() As String
            Get
                Return ResourceManager.GetString("R44440", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44441() As String
            Get
                Return ResourceManager.GetString("R44441", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44443() As String
            Get
                Return ResourceManager.GetString("R44443", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44444() As String
            Get
                Return ResourceManager.GetString("R44444", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44445() As String
            Get
                Return ResourceManager.GetString("R44445", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44446() As String
            Get
                Return ResourceManager.GetString("R44446", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44447() As String
            Get
                Return ResourceManager.GetString("R44447", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44448() As String
            Get
                Return ResourceManager.GetString("R44448", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44450() As String
            Get
                Return ResourceManager.GetString("R44450", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44451() As String
            Get
                Return ResourceManager.GetString("R44451", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44452() As String
            Get
                Return ResourceManager.GetString("R44452", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44454() As String
            Get
                Return ResourceManager.GetString("R44454", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44455() As String
            Get
                Return ResourceManager.GetString("R44455", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44456() As String
            Get
                Return ResourceManager.GetString("R44456", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44457() As String
            Get
                Return ResourceManager.GetString("R44457", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44458() As String
            Get
                Return ResourceManager.GetString("R44458", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44459() As String
            Get
                Return ResourceManager.GetString("R44459", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44460() As String
            Get
                Return ResourceManager.GetString("R44460", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44461() As String
            Get
                Return ResourceManager.GetString("R44461", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44462() As String
            Get
                Return ResourceManager.GetString("R44462", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44463() As String
            Get
                Return ResourceManager.GetString("R44463", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44464() As String
            Get
                Return ResourceManager.GetString("R44464", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44465() As String
            Get
                Return ResourceManager.GetString("R44465", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44466() As String
            Get
                Return ResourceManager.GetString("R44466", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44467() As String
            Get
                Return ResourceManager.GetString("R44467", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44468() As String
            Get
                Return ResourceManager.GetString("R44468", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44469() As String
            Get
                Return ResourceManager.GetString("R44469", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44470() As String
            Get
                Return ResourceManager.GetString("R44470", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44471() As String
            Get
                Return ResourceManager.GetString("R44471", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44472() As String
            Get
                Return ResourceManager.GetString("R44472", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44473() As String
            Get
                Return ResourceManager.GetString("R44473", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44474() As String
            Get
                Return ResourceManager.GetString("R44474", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44475() As String
            Get
                Return ResourceManager.GetString("R44475", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44476() As String
            Get
                Return ResourceManager.GetString("R44476", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44478() As String
            Get
                Return ResourceManager.GetString("R44478", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44479() As String
            Get
                Return ResourceManager.GetString("R44479", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44480() As String
            Get
                Return ResourceManager.GetString("R44480", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44481() As String
            Get
                Return ResourceManager.GetString("R44481", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44482() As String
            Get
                Return ResourceManager.GetString("R44482", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44601() As String
            Get
                Return ResourceManager.GetString("R44601", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44602() As String
            Get
                Return ResourceManager.GetString("R44602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44603() As String
            Get
                Return ResourceManager.GetString("R44603", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44604() As String
            Get
                Return ResourceManager.GetString("R44604", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44605() As String
            Get
                Return ResourceManager.GetString("R44605", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44606() As String
            Get
                Return ResourceManager.GetString("R44606", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44607() As String
            Get
                Return ResourceManager.GetString("R44607", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44608() As String
            Get
                Return ResourceManager.GetString("R44608", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44609() As String
            Get
                Return ResourceManager.GetString("R44609", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44610() As String
            Get
                Return ResourceManager.GetString("R44610", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44611() As String
            Get
                Return ResourceManager.GetString("R44611", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44900() As String
            Get
                Return ResourceManager.GetString("R44900", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44902() As String
            Get
                Return ResourceManager.GetString("R44902", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44903() As String
            Get
                Return ResourceManager.GetString("R44903", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44904() As String
            Get
                Return ResourceManager.GetString("R44904", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44905() As String
            Get
                Return ResourceManager.GetString("R44905", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44906() As String
            Get
                Return ResourceManager.GetString("R44906", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44907() As String
            Get
                Return ResourceManager.GetString("R44907", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44908() As String
            Get
                Return ResourceManager.GetString("R44908", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44909() As String
            Get
                Return ResourceManager.GetString("R44909", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44910() As String
            Get
                Return ResourceManager.GetString("R44910", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R44911() As String
            Get
                Return ResourceManager.GetString("R44911", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45() As String
            Get
                Return ResourceManager.GetString("R45", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4501() As String
            Get
                Return ResourceManager.GetString("R4501", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4502() As String
            Get
                Return ResourceManager.GetString("R4502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4506() As String
            Get
                Return ResourceManager.GetString("R4506", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4509() As String
            Get
                Return ResourceManager.GetString("R4509", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4510() As String
            Get
                Return ResourceManager.GetString("R4510", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4511() As String
            Get
                Return ResourceManager.GetString("R4511", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4512() As String
            Get
                Return ResourceManager.GetString("R4512", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4513() As String
            Get
                Return ResourceManager.GetString("R4513", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4514() As String
            Get
                Return ResourceManager.GetString("R4514", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R4515() As String
            Get
                Return ResourceManager.GetString("R4515", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45201() As String
            Get
                Return ResourceManager.GetString("R45201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45301() As String
            Get
                Return ResourceManager.GetString("R45301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45302() As String
            Get
                Return ResourceManager.GetString("R45302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45303() As String
            Get
                Return ResourceManager.GetString("R45303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45304() As String
            Get
                Return ResourceManager.GetString("R45304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45400() As String
            Get
                Return ResourceManager.GetString("R45400", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45402() As String
            Get
                Return ResourceManager.GetString("R45402", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45403() As String
            Get
                Return ResourceManager.GetString("R45403", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45404() As String
            Get
                Return ResourceManager.GetString("R45404", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45405() As String
            Get
                Return ResourceManager.GetString("R45405", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45406() As String
            Get
                Return ResourceManager.GetString("R45406", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45407() As String
            Get
                Return ResourceManager.GetString("R45407", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45408() As String
            Get
                Return ResourceManager.GetString("R45408", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45409() As String
            Get
                Return ResourceManager.GetString("R45409", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45410() As String
            Get
                Return ResourceManager.GetString("R45410", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45411() As String
            Get
                Return ResourceManager.GetString("R45411", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45412() As String
            Get
                Return ResourceManager.GetString("R45412", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45413() As String
            Get
                Return ResourceManager.GetString("R45413", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45414() As String
            Get
                Return ResourceManager.GetString("R45414", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45415() As String
            Get
                Return ResourceManager.GetString("R45415", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45416() As String
            Get
                Return ResourceManager.GetString("R45416", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45417() As String
            Get
                Return ResourceManager.GetString("R45417", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45418() As String
            Get
                Return ResourceManager.GetString("R45418", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45419() As String
            Get
                Return ResourceManager.GetString("R45419", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45420() As String
            Get
                Return ResourceManager.GetString("R45420", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45421() As String
            Get
                Return ResourceManager.GetString("R45421", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45422() As String
            Get
                Return ResourceManager.GetString("R45422", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45423() As String
            Get
                Return ResourceManager.GetString("R45423", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45424() As String
            Get
                Return ResourceManager.GetString("R45424", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45425() As String
            Get
                Return ResourceManager.GetString("R45425", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45426() As String
            Get
                Return ResourceManager.GetString("R45426", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45427() As String
            Get
                Return ResourceManager.GetString("R45427", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45428() As String
            Get
                Return ResourceManager.GetString("R45428", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45429() As String
            Get
                Return ResourceManager.GetString("R45429", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45430() As String
            Get
                Return ResourceManager.GetString("R45430", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45501() As String
            Get
                Return ResourceManager.GetString("R45501", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45502() As String
            Get
                Return ResourceManager.GetString("R45502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45503() As String
            Get
                Return ResourceManager.GetString("R45503", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45504() As String
            Get
                Return ResourceManager.GetString("R45504", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45505() As String
            Get
                Return ResourceManager.GetString("R45505", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45506() As String
            Get
                Return ResourceManager.GetString("R45506", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45507() As String
            Get
                Return ResourceManager.GetString("R45507", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45508() As String
            Get
                Return ResourceManager.GetString("R45508", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45509() As String
            Get
                Return ResourceManager.GetString("R45509", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45510() As String
            Get
                Return ResourceManager.GetString("R45510", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45511() As String
            Get
                Return ResourceManager.GetString("R45511", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45512() As String
            Get
                Return ResourceManager.GetString("R45512", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45513() As String
            Get
                Return ResourceManager.GetString("R45513", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45514() As String
            Get
                Return ResourceManager.GetString("R45514", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45515() As String
            Get
                Return ResourceManager.GetString("R45515", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45516() As String
            Get
                Return ResourceManager.GetString("R45516", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45517() As String
            Get
                Return ResourceManager.GetString("R45517", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45518() As String
            Get
                Return ResourceManager.GetString("R45518", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45519() As String
            Get
                Return ResourceManager.GetString("R45519", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45520() As String
            Get
                Return ResourceManager.GetString("R45520", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45521() As String
            Get
                Return ResourceManager.GetString("R45521", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45522() As String
            Get
                Return ResourceManager.GetString("R45522", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45523() As String
            Get
                Return ResourceManager.GetString("R45523", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45524() As String
            Get
                Return ResourceManager.GetString("R45524", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45525() As String
            Get
                Return ResourceManager.GetString("R45525", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45526() As String
            Get
                Return ResourceManager.GetString("R45526", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45527() As String
            Get
                Return ResourceManager.GetString("R45527", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45528() As String
            Get
                Return ResourceManager.GetString("R45528", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45529() As String
            Get
                Return ResourceManager.GetString("R45529", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45530() As String
            Get
                Return ResourceManager.GetString("R45530", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45531() As String
            Get
                Return ResourceManager.GetString("R45531", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45532() As String
            Get
                Return ResourceManager.GetString("R45532", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45533() As String
            Get
                Return ResourceManager.GetString("R45533", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45534() As String
            Get
                Return ResourceManager.GetString("R45534", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45535() As String
            Get
                Return ResourceManager.GetString("R45535", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45536() As String
            Get
                Return ResourceManager.GetString("R45536", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45537() As String
            Get
                Return ResourceManager.GetString("R45537", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45538() As String
            Get
                Return ResourceManager.GetString("R45538", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45539() As String
            Get
                Return ResourceManager.GetString("R45539", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45540() As String
            Get
                Return ResourceManager.GetString("R45540", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45541() As String
            Get
                Return ResourceManager.GetString("R45541", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45542() As String
            Get
                Return ResourceManager.GetString("R45542", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45543() As String
            Get
                Return ResourceManager.GetString("R45543", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45544() As String
            Get
                Return ResourceManager.GetString("R45544", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45545() As String
            Get
                Return ResourceManager.GetString("R45545", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45546() As String
            Get
                Return ResourceManager.GetString("R45546", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45601() As String
            Get
                Return ResourceManager.GetString("R45601", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45602() As String
            Get
                Return ResourceManager.GetString("R45602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45603() As String
            Get
                Return ResourceManager.GetString("R45603", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45604() As String
            Get
                Return ResourceManager.GetString("R45604", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45605() As String
            Get
                Return ResourceManager.GetString("R45605", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45606() As String
            Get
                Return ResourceManager.GetString("R45606", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45607() As String
            Get
                Return ResourceManager.GetString("R45607", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45608() As String
            Get
                Return ResourceManager.GetString("R45608", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45609() As String
            Get
                Return ResourceManager.GetString("R45609", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45610() As String
            Get
                Return ResourceManager.GetString("R45610", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45611() As String
            Get
                Return ResourceManager.GetString("R45611", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45612() As String
            Get
                Return ResourceManager.GetString("R45612", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45613() As String
            Get
                Return ResourceManager.GetString("R45613", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45614() As String
            Get
                Return ResourceManager.GetString("R45614", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45701() As String
            Get
                Return ResourceManager.GetString("R45701", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45702() As String
            Get
                Return ResourceManager.GetString("R45702", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45703() As String
            Get
                Return ResourceManager.GetString("R45703", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45704() As String
            Get
                Return ResourceManager.GetString("R45704", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45705() As String
            Get
                Return ResourceManager.GetString("R45705", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45706() As String
            Get
                Return ResourceManager.GetString("R45706", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45707() As String
            Get
                Return ResourceManager.GetString("R45707", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45708() As String
            Get
                Return ResourceManager.GetString("R45708", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45900() As String
            Get
                Return ResourceManager.GetString("R45900", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45901() As String
            Get
                Return ResourceManager.GetString("R45901", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45902() As String
            Get
                Return ResourceManager.GetString("R45902", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45903() As String
            Get
                Return ResourceManager.GetString("R45903", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45904() As String
            Get
                Return ResourceManager.GetString("R45904", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45905() As String
            Get
                Return ResourceManager.GetString("R45905", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45906() As String
            Get
                Return ResourceManager.GetString("R45906", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45907() As String
            Get
                Return ResourceManager.GetString("R45907", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R45908() As String
            Get
                Return ResourceManager.GetString("R45908", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46() As String
            Get
                Return ResourceManager.GetString("R46", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46000() As String
            Get
                Return ResourceManager.GetString("R46000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46001() As String
            Get
                Return ResourceManager.GetString("R46001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46002() As String
            Get
                Return ResourceManager.GetString("R46002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46003() As String
            Get
                Return ResourceManager.GetString("R46003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46004() As String
            Get
                Return ResourceManager.GetString("R46004", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46005() As String
            Get
                Return ResourceManager.GetString("R46005", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46006() As String
            Get
                Return ResourceManager.GetString("R46006", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46007() As String
            Get
                Return ResourceManager.GetString("R46007", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46008() As String
            Get
                Return ResourceManager.GetString("R46008", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46009() As String
            Get
                Return ResourceManager.GetString("R46009", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46010() As String
            Get
                Return ResourceManager.GetString("R46010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46011() As String
            Get
                Return ResourceManager.GetString("R46011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46012() As String
            Get
                Return ResourceManager.GetString("R46012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46013() As String
            Get
                Return ResourceManager.GetString("R46013", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46014() As String
            Get
                Return ResourceManager.GetString("R46014", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46015() As String
            Get
                Return ResourceManager.GetString("R46015", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46016() As String
            Get
                Return ResourceManager.GetString("R46016", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46017() As String
            Get
                Return ResourceManager.GetString("R46017", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46018() As String
            Get
                Return ResourceManager.GetString("R46018", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46019() As String
            Get
                Return ResourceManager.GetString("R46019", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R46020() As String
            Get
                Return ResourceManager.GetString("R46020", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
