Namespace My.Resources

    Partial Friend Class ResourceStrings

        Friend Shared ReadOnly Property R50175() As String
            Get
                Return ResourceManager.GetString("R50175", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50176() As String
            Get
                Return ResourceManager.GetString("R50176", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50177() As String
            Get
                Return ResourceManager.GetString("R50177", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50178() As String
            Get
                Return ResourceManager.GetString("R50178", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50179() As String
            Get
                Return ResourceManager.GetString("R50179", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50180() As String
            Get
                Return ResourceManager.GetString("R50180", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50181() As String
            Get
                Return ResourceManager.GetString("R50181", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50182() As String
            Get
                Return ResourceManager.GetString("R50182", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50183() As String
            Get
                Return ResourceManager.GetString("R50183", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50184() As String
            Get
                Return ResourceManager.GetString("R50184", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50185() As String
            Get
                Return ResourceManager.GetString("R50185", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50186() As String
            Get
                Return ResourceManager.GetString("R50186", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50187() As String
            Get
                Return ResourceManager.GetString("R50187", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50188() As String
            Get
                Return ResourceManager.GetString("R50188", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50189() As String
            Get
                Return ResourceManager.GetString("R50189", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50190() As String
            Get
                Return ResourceManager.GetString("R50190", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50191() As String
            Get
                Return ResourceManager.GetString("R50191", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50192() As String
            Get
                Return ResourceManager.GetString("R50192", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50193() As String
            Get
                Return ResourceManager.GetString("R50193", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50194() As String
            Get
                Return ResourceManager.GetString("R50194", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50195() As String
            Get
                Return ResourceManager.GetString("R50195", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50196() As String
            Get
                Return ResourceManager.GetString("R50196", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50197() As String
            Get
                Return ResourceManager.GetString("R50197", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50198() As String
            Get
                Return ResourceManager.GetString("R50198", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50199() As String
            Get
                Return ResourceManager.GetString("R50199", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50200() As String
            Get
                Return ResourceManager.GetString("R50200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50201() As String
            Get
                Return ResourceManager.GetString("R50201", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50202() As String
            Get
                Return ResourceManager.GetString("R50202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50203() As String
            Get
                Return ResourceManager.GetString("R50203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50204() As String
            Get
                Return ResourceManager.GetString("R50204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50205() As String
            Get
                Return ResourceManager.GetString("R50205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50206() As String
            Get
                Return ResourceManager.GetString("R50206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50207() As String
            Get
                Return ResourceManager.GetString("R50207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50208() As String
            Get
                Return ResourceManager.GetString("R50208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50209() As String
            Get
                Return ResourceManager.GetString("R50209", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50210() As String
            Get
                Return ResourceManager.GetString("R50210", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50211() As String
            Get
                Return ResourceManager.GetString("R50211", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50212() As String
            Get
                Return ResourceManager.GetString("R50212", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50213() As String
            Get
                Return ResourceManager.GetString("R50213", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50214() As String
            Get
                Return ResourceManager.GetString("R50214", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50215() As String
            Get
                Return ResourceManager.GetString("R50215", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50216() As String
            Get
                Return ResourceManager.GetString("R50216", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50217() As String
            Get
                Return ResourceManager.GetString("R50217", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50218() As String
            Get
                Return ResourceManager.GetString("R50218", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50219() As String
            Get
                Return ResourceManager.GetString("R50219", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50220() As String
            Get
                Return ResourceManager.GetString("R50220", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50221() As String
            Get
                Return ResourceManager.GetString("R50221", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50222() As String
            Get
                Return ResourceManager.GetString("R50222", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50223() As String
            Get
                Return ResourceManager.GetString("R50223", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50224() As String
            Get
                Return ResourceManager.GetString("R50224", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50225() As String
            Get
                Return ResourceManager.GetString("R50225", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50226() As String
            Get
                Return ResourceManager.GetString("R50226", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50227() As String
            Get
                Return ResourceManager.GetString("R50227", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50228() As String
            Get
                Return ResourceManager.GetString("R50228", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50229() As String
            Get
                Return ResourceManager.GetString("R50229", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50230() As String
            Get
                Return ResourceManager.GetString("R50230", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50231() As String
            Get
                Return ResourceManager.GetString("R50231", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50232() As String
            Get
                Return ResourceManager.GetString("R50232", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50233() As String
            Get
                Return ResourceManager.GetString("R50233", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50234() As String
            Get
                Return ResourceManager.GetString("R50234", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50235() As String
            Get
                Return ResourceManager.GetString("R50235", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50236() As String
            Get
                Return ResourceManager.GetString("R50236", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50237() As String
            Get
                Return ResourceManager.GetString("R50237", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50238() As String
            Get
                Return ResourceManager.GetString("R50238", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50239() As String
            Get
                Return ResourceManager.GetString("R50239", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50240() As String
            Get
                Return ResourceManager.GetString("R50240", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50241() As String
            Get
                Return ResourceManager.GetString("R50241", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50242() As String
            Get
                Return ResourceManager.GetString("R50242", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50243() As String
            Get
                Return ResourceManager.GetString("R50243", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50244() As String
            Get
                Return ResourceManager.GetString("R50244", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50245() As String
            Get
                Return ResourceManager.GetString("R50245", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50246() As String
            Get
                Return ResourceManager.GetString("R50246", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50247() As String
            Get
                Return ResourceManager.GetString("R50247", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50248() As String
            Get
                Return ResourceManager.GetString("R50248", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50249() As String
            Get
                Return ResourceManager.GetString("R50249", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50250() As String
            Get
                Return ResourceManager.GetString("R50250", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50251() As String
            Get
                Return ResourceManager.GetString("R50251", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50252() As String
            Get
                Return ResourceManager.GetString("R50252", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50253() As String
            Get
                Return ResourceManager.GetString("R50253", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50254() As String
            Get
                Return ResourceManager.GetString("R50254", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50256() As String
            Get
                Return ResourceManager.GetString("R50256", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50257() As String
            Get
                Return ResourceManager.GetString("R50257", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50258() As String
            Get
                Return ResourceManager.GetString("R50258", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50259() As String
            Get
                Return ResourceManager.GetString("R50259", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50260() As String
            Get
                Return ResourceManager.GetString("R50260", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R50261() As String
            Get
                Return ResourceManager.GetString("R50261", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51() As String
            Get
                Return ResourceManager.GetString("R51", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51100() As String
            Get
                Return ResourceManager.GetString("R51100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51102() As String
            Get
                Return ResourceManager.GetString("R51102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51103() As String
            Get
                Return ResourceManager.GetString("R51103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51104() As String
            Get
                Return ResourceManager.GetString("R51104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51105() As String
            Get
                Return ResourceManager.GetString("R51105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51106() As String
            Get
                Return ResourceManager.GetString("R51106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51107() As String
            Get
                Return ResourceManager.GetString("R51107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51108() As String
            Get
                Return ResourceManager.GetString("R51108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51109() As String
            Get
                Return ResourceManager.GetString("R51109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51110() As String
            Get
                Return ResourceManager.GetString("R51110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51111() As String
            Get
                Return ResourceManager.GetString("R51111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51112() As String
            Get
                Return ResourceManager.GetString("R51112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51113() As String
            Get
                Return ResourceManager.GetString("R51113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51114() As String
            Get
                Return ResourceManager.GetString("R51114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51115() As String
            Get
                Return ResourceManager.GetString("R51115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51200() As String
            Get
                Return ResourceManager.GetString("R51200", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51202() As String
            Get
                Return ResourceManager.GetString("R51202", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51203() As String
            Get
                Return ResourceManager.GetString("R51203", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51204() As String
            Get
                Return ResourceManager.GetString("R51204", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51205() As String
            Get
                Return ResourceManager.GetString("R51205", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51206() As String
            Get
                Return ResourceManager.GetString("R51206", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51207() As String
            Get
                Return ResourceManager.GetString("R51207", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51208() As String
            Get
                Return ResourceManager.GetString("R51208", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51209() As String
            Get
                Return ResourceManager.GetString("R51209", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51210() As String
            Get
                Return ResourceManager.GetString("R51210", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51211() As String
            Get
                Return ResourceManager.GetString("R51211", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51212() As String
            Get
                Return ResourceManager.GetString("R51212", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51213() As String
            Get
                Return ResourceManager.GetString("R51213", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51214() As String
            Get
                Return ResourceManager.GetString("R51214", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51215() As String
            Get
                Return ResourceManager.GetString("R51215", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51216() As String
            Get
                Return ResourceManager.GetString("R51216", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51217() As String
            Get
                Return ResourceManager.GetString("R51217", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51218() As String
            Get
                Return ResourceManager.GetString("R51218", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51219() As String
            Get
                Return ResourceManager.GetString("R51219", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51220() As String
            Get
                Return ResourceManager.GetString("R51220", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51221() As String
            Get
                Return ResourceManager.GetString("R51221", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51222() As String
            Get
                Return ResourceManager.GetString("R51222", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51223() As String
            Get
                Return ResourceManager.GetString("R51223", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51224() As String
            Get
                Return ResourceManager.GetString("R51224", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51301() As String
            Get
                Return ResourceManager.GetString("R51301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51302() As String
            Get
                Return ResourceManager.GetString("R51302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51303() As String
            Get
                Return ResourceManager.GetString("R51303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51304() As String
            Get
                Return ResourceManager.GetString("R51304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51305() As String
            Get
                Return ResourceManager.GetString("R51305", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51306() As String
            Get
                Return ResourceManager.GetString("R51306", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51401() As String
            Get
                Return ResourceManager.GetString("R51401", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51402() As String
            Get
                Return ResourceManager.GetString("R51402", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51403() As String
            Get
                Return ResourceManager.GetString("R51403", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51404() As String
            Get
                Return ResourceManager.GetString("R51404", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51405() As String
            Get
                Return ResourceManager.GetString("R51405", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51406() As String
            Get
                Return ResourceManager.GetString("R51406", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51407() As String
            Get
                Return ResourceManager.GetString("R51407", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51408() As String
            Get
                Return ResourceManager.GetString("R51408", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51409() As String
            Get
                Return ResourceManager.GetString("R51409", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51500() As String
            Get
                Return ResourceManager.GetString("R51500", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51502() As String
            Get
                Return ResourceManager.GetString("R51502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51503() As String
            Get
                Return ResourceManager.GetString("R51503", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51504() As String
            Get
                Return ResourceManager.GetString("R51504", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51505() As String
            Get
                Return ResourceManager.GetString("R51505", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51506() As String
            Get
                Return ResourceManager.GetString("R51506", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51507() As String
            Get
                Return ResourceManager.GetString("R51507", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51508() As String
            Get
                Return ResourceManager.GetString("R51508", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51509() As String
            Get
                Return ResourceManager.GetString("R51509", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51510() As String
            Get
                Return ResourceManager.GetString("R51510", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51511() As String
            Get
                Return ResourceManager.GetString("R51511", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51512() As String
            Get
                Return ResourceManager.GetString("R51512", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51513() As String
            Get
                Return ResourceManager.GetString("R51513", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51514() As String
            Get
                Return ResourceManager.GetString("R51514", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51515() As String
            Get
                Return ResourceManager.GetString("R51515", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51516() As String
            Get
                Return ResourceManager.GetString("R51516", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51517() As String
            Get
                Return ResourceManager.GetString("R51517", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51518() As String
            Get
                Return ResourceManager.GetString("R51518", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51519() As String
            Get
                Return ResourceManager.GetString("R51519", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51520() As String
            Get
                Return ResourceManager.GetString("R51520", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51521() As String
            Get
                Return ResourceManager.GetString("R51521", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51522() As String
            Get
                Return ResourceManager.GetString("R51522", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51523() As String
            Get
                Return ResourceManager.GetString("R51523", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51524() As String
            Get
                Return ResourceManager.GetString("R51524", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51525() As String
            Get
                Return ResourceManager.GetString("R51525", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51526() As String
            Get
                Return ResourceManager.GetString("R51526", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51527() As String
            Get
                Return ResourceManager.GetString("R51527", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51528() As String
            Get
                Return ResourceManager.GetString("R51528", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51529() As String
            Get
                Return ResourceManager.GetString("R51529", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51530() As String
            Get
                Return ResourceManager.GetString("R51530", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51531() As String
            Get
                Return ResourceManager.GetString("R51531", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51532() As String
            Get
                Return ResourceManager.GetString("R51532", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51533() As String
            Get
                Return ResourceManager.GetString("R51533", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51534() As String
            Get
                Return ResourceManager.GetString("R51534", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51535() As String
            Get
                Return ResourceManager.GetString("R51535", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51536() As String
            Get
                Return ResourceManager.GetString("R51536", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51537() As String
            Get
                Return ResourceManager.GetString("R51537", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51538() As String
            Get
                Return ResourceManager.GetString("R51538", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51539() As String
            Get
                Return ResourceManager.GetString("R51539", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51540() As String
            Get
                Return ResourceManager.GetString("R51540", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51541() As String
            Get
                Return ResourceManager.GetString("R51541", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51542() As String
            Get
                Return ResourceManager.GetString("R51542", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51543() As String
            Get
                Return ResourceManager.GetString("R51543", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51544() As String
            Get
                Return ResourceManager.GetString("R51544", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51600() As String
            Get
                Return ResourceManager.GetString("R51600", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51602() As String
            Get
                Return ResourceManager.GetString("R51602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51603() As String
            Get
                Return ResourceManager.GetString("R51603", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51604() As String
            Get
                Return ResourceManager.GetString("R51604", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51605() As String
            Get
                Return ResourceManager.GetString("R51605", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51606() As String
            Get
                Return ResourceManager.GetString("R51606", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51607() As String
            Get
                Return ResourceManager.GetString("R51607", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51608() As String
            Get
                Return ResourceManager.GetString("R51608", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51609() As String
            Get
                Return ResourceManager.GetString("R51609", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51610() As String
            Get
                Return ResourceManager.GetString("R51610", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51611() As String
            Get
                Return ResourceManager.GetString("R51611", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51612() As String
            Get
                Return ResourceManager.GetString("R51612", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51613() As String
            Get
                Return ResourceManager.GetString("R51613", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51614() As String
            Get
                Return ResourceManager.GetString("R51614", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51615() As String
            Get
                Return ResourceManager.GetString("R51615", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51616() As String
            Get
                Return ResourceManager.GetString("R51616", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51617() As String
            Get
                Return ResourceManager.GetString("R51617", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51618() As String
            Get
                Return ResourceManager.GetString("R51618", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51619() As String
            Get
                Return ResourceManager.GetString("R51619", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51620() As String
            Get
                Return ResourceManager.GetString("R51620", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51621() As String
            Get
                Return ResourceManager.GetString("R51621", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51700() As String
            Get
                Return ResourceManager.GetString("R51700", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51701() As String
            Get
                Return ResourceManager.GetString("R51701", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51702() As String
            Get
                Return ResourceManager.GetString("R51702", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51703() As String
            Get
                Return ResourceManager.GetString("R51703", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51704() As String
            Get
                Return ResourceManager.GetString("R51704", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51705() As String
            Get
                Return ResourceManager.GetString("R51705", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51707() As String
            Get
                Return ResourceManager.GetString("R51707", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51708() As String
            Get
                Return ResourceManager.GetString("R51708", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51709() As String
            Get
                Return ResourceManager.GetString("R51709", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51710() As String
            Get
                Return ResourceManager.GetString("R51710", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51711() As String
            Get
                Return ResourceManager.GetString("R51711", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51712() As String
            Get
                Return ResourceManager.GetString("R51712", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51713() As String
            Get
                Return ResourceManager.GetString("R51713", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51714() As String
            Get
                Return ResourceManager.GetString("R51714", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51715() As String
            Get
                Return ResourceManager.GetString("R51715", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51716() As String
            Get
                Return ResourceManager.GetString("R51716", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51717() As String
            Get
                Return ResourceManager.GetString("R51717", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51718() As String
            Get
                Return ResourceManager.GetString("R51718", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51719() As String
            Get
                Return ResourceManager.GetString("R51719", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51720() As String
            Get
                Return ResourceManager.GetString("R51720", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51721() As String
            Get
                Return ResourceManager.GetString("R51721", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51722() As String
            Get
                Return ResourceManager.GetString("R51722", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51723() As String
            Get
                Return ResourceManager.GetString("R51723", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51724() As String
            Get
                Return ResourceManager.GetString("R51724", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51725() As String
            Get
                Return ResourceManager.GetString("R51725", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51726() As String
            Get
                Return ResourceManager.GetString("R51726", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51727() As String
            Get
                Return ResourceManager.GetString("R51727", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51728() As String
            Get
                Return ResourceManager.GetString("R51728", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51729() As String
            Get
                Return ResourceManager.GetString("R51729", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51730() As String
            Get
                Return ResourceManager.GetString("R51730", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51731() As String
            Get
                Return ResourceManager.GetString("R51731", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51732() As String
            Get
                Return ResourceManager.GetString("R51732", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51733() As String
            Get
                Return ResourceManager.GetString("R51733", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51734() As String
            Get
                Return ResourceManager.GetString("R51734", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51735() As String
            Get
                Return ResourceManager.GetString("R51735", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51736() As String
            Get
                Return ResourceManager.GetString("R51736", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51737() As String
            Get
                Return ResourceManager.GetString("R51737", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51738() As String
            Get
                Return ResourceManager.GetString("R51738", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51739() As String
            Get
                Return ResourceManager.GetString("R51739", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51740() As String
            Get
                Return ResourceManager.GetString("R51740", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51741() As String
            Get
                Return ResourceManager.GetString("R51741", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51742() As String
            Get
                Return ResourceManager.GetString("R51742", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51743() As String
            Get
                Return ResourceManager.GetString("R51743", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51744() As String
            Get
                Return ResourceManager.GetString("R51744", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51745() As String
            Get
                Return ResourceManager.GetString("R51745", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51746() As String
            Get
                Return ResourceManager.GetString("R51746", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51747() As String
            Get
                Return ResourceManager.GetString("R51747", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51748() As String
            Get
                Return ResourceManager.GetString("R51748", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51749() As String
            Get
                Return ResourceManager.GetString("R51749", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51750() As String
            Get
                Return ResourceManager.GetString("R51750", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51751() As String
            Get
                Return ResourceManager.GetString("R51751", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51752() As String
            Get
                Return ResourceManager.GetString("R51752", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51753() As String
            Get
                Return ResourceManager.GetString("R51753", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51754() As String
            Get
                Return ResourceManager.GetString("R51754", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51755() As String
            Get
                Return ResourceManager.GetString("R51755", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51756() As String
            Get
                Return ResourceManager.GetString("R51756", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51757() As String
            Get
                Return ResourceManager.GetString("R51757", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51758() As String
            Get
                Return ResourceManager.GetString("R51758", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51759() As String
            Get
                Return ResourceManager.GetString("R51759", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51760() As String
            Get
                Return ResourceManager.GetString("R51760", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51761() As String
            Get
                Return ResourceManager.GetString("R51761", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51762() As String
            Get
                Return ResourceManager.GetString("R51762", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51763() As String
            Get
                Return ResourceManager.GetString("R51763", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51764() As String
            Get
                Return ResourceManager.GetString("R51764", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51765() As String
            Get
                Return ResourceManager.GetString("R51765", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51766() As String
            Get
                Return ResourceManager.GetString("R51766", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51767() As String
            Get
                Return ResourceManager.GetString("R51767", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51768() As String
            Get
                Return ResourceManager.GetString("R51768", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51769() As String
            Get
                Return ResourceManager.GetString("R51769", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51770() As String
            Get
                Return ResourceManager.GetString("R51770", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51771() As String
            Get
                Return ResourceManager.GetString("R51771", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51772() As String
            Get
                Return ResourceManager.GetString("R51772", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51773() As String
            Get
                Return ResourceManager.GetString("R51773", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51774() As String
            Get
                Return ResourceManager.GetString("R51774", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51775() As String
            Get
                Return ResourceManager.GetString("R51775", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51776() As String
            Get
                Return ResourceManager.GetString("R51776", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51777() As String
            Get
                Return ResourceManager.GetString("R51777", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51778() As String
            Get
                Return ResourceManager.GetString("R51778", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51779() As String
            Get
                Return ResourceManager.GetString("R51779", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R51780() As String
            Get
                Return ResourceManager.GetString("R51780", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
