Namespace My.Resources

    Partial Friend Class ResourceStrings

        Friend Shared ReadOnly Property R27642() As String
            Get
                Return ResourceManager.GetString("R27642", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27643() As String
            Get
                Return ResourceManager.GetString("R27643", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27644() As String
            Get
                Return ResourceManager.GetString("R27644", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27645() As String
            Get
                Return ResourceManager.GetString("R27645", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27646() As String
            Get
                Return ResourceManager.GetString("R27646", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27647() As String
            Get
                Return ResourceManager.GetString("R27647", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27648() As String
            Get
                Return ResourceManager.GetString("R27648", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27649() As String
            Get
                Return ResourceManager.GetString("R27649", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27650() As String
            Get
                Return ResourceManager.GetString("R27650", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27651() As String
            Get
                Return ResourceManager.GetString("R27651", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27652() As String
            Get
                Return ResourceManager.GetString("R27652", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27653() As String
            Get
                Return ResourceManager.GetString("R27653", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27654() As String
            Get
                Return ResourceManager.GetString("R27654", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27655() As String
            Get
                Return ResourceManager.GetString("R27655", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27656() As String
            Get
                Return ResourceManager.GetString("R27656", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27657() As String
            Get
                Return ResourceManager.GetString("R27657", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27658() As String
            Get
                Return ResourceManager.GetString("R27658", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27659() As String
            Get
                Return ResourceManager.GetString("R27659", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27660() As String
            Get
                Return ResourceManager.GetString("R27660", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27661() As String
            Get
                Return ResourceManager.GetString("R27661", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27662() As String
            Get
                Return ResourceManager.GetString("R27662", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27663() As String
            Get
                Return ResourceManager.GetString("R27663", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27664() As String
            Get
                Return ResourceManager.GetString("R27664", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27665() As String
            Get
                Return ResourceManager.GetString("R27665", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27666() As String
            Get
                Return ResourceManager.GetString("R27666", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27667() As String
            Get
                Return ResourceManager.GetString("R27667", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27668() As String
            Get
                Return ResourceManager.GetString("R27668", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27669() As String
            Get
                Return ResourceManager.GetString("R27669", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27670() As String
            Get
                Return ResourceManager.GetString("R27670", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27671() As String
            Get
                Return ResourceManager.GetString("R27671", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27672() As String
            Get
                Return ResourceManager.GetString("R27672", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27673() As String
            Get
                Return ResourceManager.GetString("R27673", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27674() As String
            Get
                Return ResourceManager.GetString("R27674", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27675() As String
            Get
                Return ResourceManager.GetString("R27675", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27676() As String
            Get
                Return ResourceManager.GetString("R27676", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27677() As String
            Get
                Return ResourceManager.GetString("R27677", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27678() As String
            Get
                Return ResourceManager.GetString("R27678", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27679() As String
            Get
                Return ResourceManager.GetString("R27679", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27680() As String
            Get
                Return ResourceManager.GetString("R27680", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27681() As String
            Get
                Return ResourceManager.GetString("R27681", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27682() As String
            Get
                Return ResourceManager.GetString("R27682", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27683() As String
            Get
                Return ResourceManager.GetString("R27683", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27684() As String
            Get
                Return ResourceManager.GetString("R27684", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27685() As String
            Get
                Return ResourceManager.GetString("R27685", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27686() As String
            Get
                Return ResourceManager.GetString("R27686", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27687() As String
            Get
                Return ResourceManager.GetString("R27687", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27688() As String
            Get
                Return ResourceManager.GetString("R27688", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27689() As String
            Get
                Return ResourceManager.GetString("R27689", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27690() As String
            Get
                Return ResourceManager.GetString("R27690", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27691() As String
            Get
                Return ResourceManager.GetString("R27691", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27692() As String
            Get
                Return ResourceManager.GetString("R27692", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27693() As String
            Get
                Return ResourceManager.GetString("R27693", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27694() As String
            Get
                Return ResourceManager.GetString("R27694", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27695() As String
            Get
                Return ResourceManager.GetString("R27695", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27696() As String
            Get
                Return ResourceManager.GetString("R27696", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27697() As String
            Get
                Return ResourceManager.GetString("R27697", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27698() As String
            Get
                Return ResourceManager.GetString("R27698", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27699() As String
            Get
                Return ResourceManager.GetString("R27699", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27700() As String
            Get
                Return ResourceManager.GetString("R27700", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27701() As String
            Get
                Return ResourceManager.GetString("R27701", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27702() As String
            Get
                Return ResourceManager.GetString("R27702", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R27703() As String
            Get
                Return ResourceManager.GetString("R27703", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28() As String
            Get
                Return ResourceManager.GetString("R28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28200() As String
            Get
                Return ResourceManager.GetString("R28200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28201() As String
            Get
                Return ResourceManager.GetString("R28201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28202() As String
            Get
                Return ResourceManager.GetString("R28202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28203() As String
            Get
                Return ResourceManager.GetString("R28203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28204() As String
            Get
                Return ResourceManager.GetString("R28204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28205() As String
            Get
                Return ResourceManager.GetString("R28205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28206() As String
            Get
                Return ResourceManager.GetString("R28206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28207() As String
            Get
                Return ResourceManager.GetString("R28207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28208() As String
            Get
                Return ResourceManager.GetString("R28208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28209() As String
            Get
                Return ResourceManager.GetString("R28209", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28210() As String
            Get
                Return ResourceManager.GetString("R28210", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28211() As String
            Get
                Return ResourceManager.GetString("R28211", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28212() As String
            Get
                Return ResourceManager.GetString("R28212", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28213() As String
            Get
                Return ResourceManager.GetString("R28213", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28214() As String
            Get
                Return ResourceManager.GetString("R28214", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28215() As String
            Get
                Return ResourceManager.GetString("R28215", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28216() As String
            Get
                Return ResourceManager.GetString("R28216", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28217() As String
            Get
                Return ResourceManager.GetString("R28217", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28218() As String
            Get
                Return ResourceManager.GetString("R28218", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28219() As String
            Get
                Return ResourceManager.GetString("R28219", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28220() As String
            Get
                Return ResourceManager.GetString("R28220", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28221() As String
            Get
                Return ResourceManager.GetString("R28221", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28222() As String
            Get
                Return ResourceManager.GetString("R28222", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28223() As String
            Get
                Return ResourceManager.GetString("R28223", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28224() As String
            Get
                Return ResourceManager.GetString("R28224", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28225() As String
            Get
                Return ResourceManager.GetString("R28225", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28226() As String
            Get
                Return ResourceManager.GetString("R28226", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28227() As String
            Get
                Return ResourceManager.GetString("R28227", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28228() As String
            Get
                Return ResourceManager.GetString("R28228", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28229() As String
            Get
                Return ResourceManager.GetString("R28229", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28230() As String
            Get
                Return ResourceManager.GetString("R28230", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28231() As String
            Get
                Return ResourceManager.GetString("R28231", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28232() As String
            Get
                Return ResourceManager.GetString("R28232", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28233() As String
            Get
                Return ResourceManager.GetString("R28233", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28234() As String
            Get
                Return ResourceManager.GetString("R28234", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28235() As String
            Get
                Return ResourceManager.GetString("R28235", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28237() As String
            Get
                Return ResourceManager.GetString("R28237", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28238() As String
            Get
                Return ResourceManager.GetString("R28238", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28239() As String
            Get
                Return ResourceManager.GetString("R28239", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28240() As String
            Get
                Return ResourceManager.GetString("R28240", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28241() As String
            Get
                Return ResourceManager.GetString("R28241", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28242() As String
            Get
                Return ResourceManager.GetString("R28242", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28243() As String
            Get
                Return ResourceManager.GetString("R28243", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28244() As String
            Get
                Return ResourceManager.GetString("R28244", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28245() As String
            Get
                Return ResourceManager.GetString("R28245", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28251() As String
            Get
                Return ResourceManager.GetString("R28251", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28252() As String
            Get
                Return ResourceManager.GetString("R28252", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28300() As String
            Get
                Return ResourceManager.GetString("R28300", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28301() As String
            Get
                Return ResourceManager.GetString("R28301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28302() As String
            Get
                Return ResourceManager.GetString("R28302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28303() As String
            Get
                Return ResourceManager.GetString("R28303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28304() As String
            Get
                Return ResourceManager.GetString("R28304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28305() As String
            Get
                Return ResourceManager.GetString("R28305", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28600() As String
            Get
                Return ResourceManager.GetString("R28600", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28601() As String
            Get
                Return ResourceManager.GetString("R28601", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28602() As String
            Get
                Return ResourceManager.GetString("R28602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28603() As String
            Get
                Return ResourceManager.GetString("R28603", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28604() As String
            Get
                Return ResourceManager.GetString("R28604", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28605() As String
            Get
                Return ResourceManager.GetString("R28605", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28606() As String
            Get
                Return ResourceManager.GetString("R28606", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28607() As String
            Get
                Return ResourceManager.GetString("R28607", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28608() As String
            Get
                Return ResourceManager.GetString("R28608", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28609() As String
            Get
                Return ResourceManager.GetString("R28609", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28610() As String
            Get
                Return ResourceManager.GetString("R28610", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28611() As String
            Get
                Return ResourceManager.GetString("R28611", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28612() As String
            Get
                Return ResourceManager.GetString("R28612", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28613() As String
            Get
                Return ResourceManager.GetString("R28613", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28614() As String
            Get
                Return ResourceManager.GetString("R28614", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28615() As String
            Get
                Return ResourceManager.GetString("R28615", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28616() As String
            Get
                Return ResourceManager.GetString("R28616", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28617() As String
            Get
                Return ResourceManager.GetString("R28617", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28618() As String
            Get
                Return ResourceManager.GetString("R28618", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28619() As String
            Get
                Return ResourceManager.GetString("R28619", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28620() As String
            Get
                Return ResourceManager.GetString("R28620", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28621() As String
            Get
                Return ResourceManager.GetString("R28621", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28622() As String
            Get
                Return ResourceManager.GetString("R28622", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28623() As String
            Get
                Return ResourceManager.GetString("R28623", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28624() As String
            Get
                Return ResourceManager.GetString("R28624", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28625() As String
            Get
                Return ResourceManager.GetString("R28625", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28626() As String
            Get
                Return ResourceManager.GetString("R28626", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28627() As String
            Get
                Return ResourceManager.GetString("R28627", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28628() As String
            Get
                Return ResourceManager.GetString("R28628", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28700() As String
            Get
                Return ResourceManager.GetString("R28700", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R28701() As String
            Get
                Return ResourceManager.GetString("R28701", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29() As String
            Get
                Return ResourceManager.GetString("R29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29300() As String
            Get
                Return ResourceManager.GetString("R29300", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29301() As String
            Get
                Return ResourceManager.GetString("R29301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29302() As String
            Get
                Return ResourceManager.GetString("R29302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29303() As String
            Get
                Return ResourceManager.GetString("R29303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29304() As String
            Get
                Return ResourceManager.GetString("R29304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29400() As String
            Get
                Return ResourceManager.GetString("R29400", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29402() As String
            Get
                Return ResourceManager.GetString("R29402", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29403() As String
            Get
                Return ResourceManager.GetString("R29403", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29404() As String
            Get
                Return ResourceManager.GetString("R29404", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29405() As String
            Get
                Return ResourceManager.GetString("R29405", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29406() As String
            Get
                Return ResourceManager.GetString("R29406", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29407() As String
            Get
                Return ResourceManager.GetString("R29407", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29408() As String
            Get
                Return ResourceManager.GetString("R29408", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29409() As String
            Get
                Return ResourceManager.GetString("R29409", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29410() As String
            Get
                Return ResourceManager.GetString("R29410", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29411() As String
            Get
                Return ResourceManager.GetString("R29411", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29412() As String
            Get
                Return ResourceManager.GetString("R29412", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29413() As String
            Get
                Return ResourceManager.GetString("R29413", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29414() As String
            Get
                Return ResourceManager.GetString("R29414", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29415() As String
            Get
                Return ResourceManager.GetString("R29415", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29416() As String
            Get
                Return ResourceManager.GetString("R29416", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29417() As String
            Get
                Return ResourceManager.GetString("R29417", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29418() As String
            Get
                Return ResourceManager.GetString("R29418", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29419() As String
            Get
                Return ResourceManager.GetString("R29419", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29420() As String
            Get
                Return ResourceManager.GetString("R29420", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29421() As String
            Get
                Return ResourceManager.GetString("R29421", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29422() As String
            Get
                Return ResourceManager.GetString("R29422", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29423() As String
            Get
                Return ResourceManager.GetString("R29423", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29424() As String
            Get
                Return ResourceManager.GetString("R29424", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29425() As String
            Get
                Return ResourceManager.GetString("R29425", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29426() As String
            Get
                Return ResourceManager.GetString("R29426", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29427() As String
            Get
                Return ResourceManager.GetString("R29427", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29428() As String
            Get
                Return ResourceManager.GetString("R29428", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29429() As String
            Get
                Return ResourceManager.GetString("R29429", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29430() As String
            Get
                Return ResourceManager.GetString("R29430", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29431() As String
            Get
                Return ResourceManager.GetString("R29431", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29432() As String
            Get
                Return ResourceManager.GetString("R29432", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29433() As String
            Get
                Return ResourceManager.GetString("R29433", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29434() As String
            Get
                Return ResourceManager.GetString("R29434", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29435() As String
            Get
                Return ResourceManager.GetString("R29435", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29436() As String
            Get
                Return ResourceManager.GetString("R29436", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29437() As String
            Get
                Return ResourceManager.GetString("R29437", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29438() As String
            Get
                Return ResourceManager.GetString("R29438", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29439() As String
            Get
                Return ResourceManager.GetString("R29439", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29440() As String
            Get
                Return ResourceManager.GetString("R29440", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29441() As String
            Get
                Return ResourceManager.GetString("R29441", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29442() As String
            Get
                Return ResourceManager.GetString("R29442", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R29443() As String
            Get
                Return ResourceManager.GetString("R29443", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3() As String
            Get
                Return ResourceManager.GetString("R3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R30() As String
            Get
                Return ResourceManager.GetString("R30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3000() As String
            Get
                Return ResourceManager.GetString("R3000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3002() As String
            Get
                Return ResourceManager.GetString("R3002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3003() As String
            Get
                Return ResourceManager.GetString("R3003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3004() As String
            Get
                Return ResourceManager.GetString("R3004", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3005() As String
            Get
                Return ResourceManager.GetString("R3005", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3006() As String
            Get
                Return ResourceManager.GetString("R3006", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3007() As String
            Get
                Return ResourceManager.GetString("R3007", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R31() As String
            Get
                Return ResourceManager.GetString("R31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3100() As String
            Get
                Return ResourceManager.GetString("R3100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3101() As String
            Get
                Return ResourceManager.GetString("R3101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3102() As String
            Get
                Return ResourceManager.GetString("R3102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3103() As String
            Get
                Return ResourceManager.GetString("R3103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3104() As String
            Get
                Return ResourceManager.GetString("R3104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3105() As String
            Get
                Return ResourceManager.GetString("R3105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3106() As String
            Get
                Return ResourceManager.GetString("R3106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3107() As String
            Get
                Return ResourceManager.GetString("R3107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3108() As String
            Get
                Return ResourceManager.GetString("R3108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3109() As String
            Get
                Return ResourceManager.GetString("R3109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3110() As String
            Get
                Return ResourceManager.GetString("R3110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3111() As String
            Get
                Return ResourceManager.GetString("R3111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3112() As String
            Get
                Return ResourceManager.GetString("R3112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3113() As String
            Get
                Return ResourceManager.GetString("R3113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3114() As String
            Get
                Return ResourceManager.GetString("R3114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3115() As String
            Get
                Return ResourceManager.GetString("R3115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3116() As String
            Get
                Return ResourceManager.GetString("R3116", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3117() As String
            Get
                Return ResourceManager.GetString("R3117", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3118() As String
            Get
                Return ResourceManager.GetString("R3118", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3119() As String
            Get
                Return ResourceManager.GetString("R3119", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3120() As String
            Get
                Return ResourceManager.GetString("R3120", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32() As String
            Get
                Return ResourceManager.GetString("R32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32100() As String
            Get
                Return ResourceManager.GetString("R32100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32101() As String
            Get
                Return ResourceManager.GetString("R32101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32102() As String
            Get
                Return ResourceManager.GetString("R32102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32103() As String
            Get
                Return ResourceManager.GetString("R32103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32104() As String
            Get
                Return ResourceManager.GetString("R32104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32105() As String
            Get
                Return ResourceManager.GetString("R32105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32106() As String
            Get
                Return ResourceManager.GetString("R32106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32107() As String
            Get
                Return ResourceManager.GetString("R32107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32108() As String
            Get
                Return ResourceManager.GetString("R32108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32109() As String
            Get
                Return ResourceManager.GetString("R32109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32110() As String
            Get
                Return ResourceManager.GetString("R32110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32111() As String
            Get
                Return ResourceManager.GetString("R32111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32112() As String
            Get
                Return ResourceManager.GetString("R32112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32113() As String
            Get
                Return ResourceManager.GetString("R32113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32200() As String
            Get
                Return ResourceManager.GetString("R32200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32201() As String
            Get
                Return ResourceManager.GetString("R32201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32202() As String
            Get
                Return ResourceManager.GetString("R32202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32203() As String
            Get
                Return ResourceManager.GetString("R32203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32204() As String
            Get
                Return ResourceManager.GetString("R32204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32205() As String
            Get
                Return ResourceManager.GetString("R32205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32206() As String
            Get
                Return ResourceManager.GetString("R32206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32207() As String
            Get
                Return ResourceManager.GetString("R32207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32208() As String
            Get
                Return ResourceManager.GetString("R32208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32301() As String
            Get
                Return ResourceManager.GetString("R32301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32302() As String
            Get
                Return ResourceManager.GetString("R32302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32303() As String
            Get
                Return ResourceManager.GetString("R32303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32304() As String
            Get
                Return ResourceManager.GetString("R32304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32305() As String
            Get
                Return ResourceManager.GetString("R32305", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32306() As String
            Get
                Return ResourceManager.GetString("R32306", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32307() As String
            Get
                Return ResourceManager.GetString("R32307", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32308() As String
            Get
                Return ResourceManager.GetString("R32308", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32309() As String
            Get
                Return ResourceManager.GetString("R32309", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32310() As String
            Get
                Return ResourceManager.GetString("R32310", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32311() As String
            Get
                Return ResourceManager.GetString("R32311", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32312() As String
            Get
                Return ResourceManager.GetString("R32312", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32313() As String
            Get
                Return ResourceManager.GetString("R32313", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32500() As String
            Get
                Return ResourceManager.GetString("R32500", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32501() As String
            Get
                Return ResourceManager.GetString("R32501", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32502() As String
            Get
                Return ResourceManager.GetString("R32502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32503() As String
            Get
                Return ResourceManager.GetString("R32503", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32504() As String
            Get
                Return ResourceManager.GetString("R32504", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32600() As String
            Get
                Return ResourceManager.GetString("R32600", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32601() As String
            Get
                Return ResourceManager.GetString("R32601", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R32602() As String
            Get
                Return ResourceManager.GetString("R32602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33() As String
            Get
                Return ResourceManager.GetString("R33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33000() As String
            Get
                Return ResourceManager.GetString("R33000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33001() As String
            Get
                Return ResourceManager.GetString("R33001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33002() As String
            Get
                Return ResourceManager.GetString("R33002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33003() As String
            Get
                Return ResourceManager.GetString("R33003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33004() As String
            Get
                Return ResourceManager.GetString("R33004", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33007() As String
            Get
                Return ResourceManager.GetString("R33007", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33008() As String
            Get
                Return ResourceManager.GetString("R33008", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33009() As String
            Get
                Return ResourceManager.GetString("R33009", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R3301() As String
            Get
                Return ResourceManager.GetString("R3301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33010() As String
            Get
                Return ResourceManager.GetString("R33010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33011() As String
            Get
                Return ResourceManager.GetString("R33011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33012() As String
            Get
                Return ResourceManager.GetString("R33012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R33013() As String
            Get
                Return ResourceManager.GetString("R33013", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
