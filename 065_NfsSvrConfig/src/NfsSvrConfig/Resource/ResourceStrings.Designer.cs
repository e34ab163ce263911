namespace NfsSvrConfig.Resource {
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    public class ResourceStrings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ResourceStrings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("NfsSvrConfig.Resource.res", typeof(ResourceStrings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string LocalizedString1 {
            get {
                return ResourceManager.GetString("R1", resourceCulture);
            }
        }
        
        public static string LocalizedString10 {
            get {
                return ResourceManager.GetString("R10", resourceCulture);
            }
        }
        
        public static string LocalizedString100 {
            get {
                return ResourceManager.GetString("R100", resourceCulture);
            }
        }
        
        public static string LocalizedString101 {
            get {
                return ResourceManager.GetString("R101", resourceCulture);
            }
        }
        
        public static string LocalizedString102 {
            get {
                return ResourceManager.GetString("R102", resourceCulture);
            }
        }
        
        public static string LocalizedString103 {
            get {
                return ResourceManager.GetString("R103", resourceCulture);
            }
        }
        
        public static string LocalizedString104 {
            get {
                return ResourceManager.GetString("R104", resourceCulture);
            }
        }
        
        public static string LocalizedString105 {
            get {
                return ResourceManager.GetString("R105", resourceCulture);
            }
        }
        
        public static string LocalizedString106 {
            get {
                return ResourceManager.GetString("R106", resourceCulture);
            }
        }
        
        public static string LocalizedString107 {
            get {
                return ResourceManager.GetString("R107", resourceCulture);
            }
        }
        
        public static string LocalizedString108 {
            get {
                return ResourceManager.GetString("R108", resourceCulture);
            }
        }
        
        public static string LocalizedString109 {
            get {
                return ResourceManager.GetString("R109", resourceCulture);
            }
        }
        
        public static string LocalizedString11 {
            get {
                return ResourceManager.GetString("R11", resourceCulture);
            }
        }
        
        public static string LocalizedString110 {
            get {
                return ResourceManager.GetString("R110", resourceCulture);
            }
        }
        
        public static string LocalizedString111 {
            get {
                return ResourceManager.GetString("R111", resourceCulture);
            }
        }
        
        public static string LocalizedString112 {
            get {
                return ResourceManager.GetString("R112", resourceCulture);
            }
        }
        
        public static string LocalizedString113 {
            get {
                return ResourceManager.GetString("R113", resourceCulture);
            }
        }
        
        public static string LocalizedString114 {
            get {
                return ResourceManager.GetString("R114", resourceCulture);
            }
        }
        
        public static string LocalizedString115 {
            get {
                return ResourceManager.GetString("R115", resourceCulture);
            }
        }
        
        public static string LocalizedString116 {
            get {
                return ResourceManager.GetString("R116", resourceCulture);
            }
        }
        
        public static string LocalizedString117 {
            get {
                return ResourceManager.GetString("R117", resourceCulture);
            }
        }
        
        public static string LocalizedString118 {
            get {
                return ResourceManager.GetString("R118", resourceCulture);
            }
        }
        
        public static string LocalizedString119 {
            get {
                return ResourceManager.GetString("R119", resourceCulture);
            }
        }
        
        public static string LocalizedString12 {
            get {
                return ResourceManager.GetString("R12", resourceCulture);
            }
        }
        
        public static string LocalizedString120 {
            get {
                return ResourceManager.GetString("R120", resourceCulture);
            }
        }
        
        public static string LocalizedString121 {
            get {
                return ResourceManager.GetString("R121", resourceCulture);
            }
        }
        
        public static string LocalizedString122 {
            get {
                return ResourceManager.GetString("R122", resourceCulture);
            }
        }
        
        public static string LocalizedString123 {
            get {
                return ResourceManager.GetString("R123", resourceCulture);
            }
        }
        
        public static string LocalizedString124 {
            get {
                return ResourceManager.GetString("R124", resourceCulture);
            }
        }
        
        public static string LocalizedString125 {
            get {
                return ResourceManager.GetString("R125", resourceCulture);
            }
        }
        
        public static string LocalizedString126 {
            get {
                return ResourceManager.GetString("R126", resourceCulture);
            }
        }
        
        public static string LocalizedString127 {
            get {
                return ResourceManager.GetString("R127", resourceCulture);
            }
        }
        
        public static string LocalizedString128 {
            get {
                return ResourceManager.GetString("R128", resourceCulture);
            }
        }
        
        public static string LocalizedString129 {
            get {
                return ResourceManager.GetString("R129", resourceCulture);
            }
        }
        
        public static string LocalizedString13 {
            get {
                return ResourceManager.GetString("R13", resourceCulture);
            }
        }
        
        public static string LocalizedString130 {
            get {
                return ResourceManager.GetString("R130", resourceCulture);
            }
        }
        
        public static string LocalizedString131 {
            get {
                return ResourceManager.GetString("R131", resourceCulture);
            }
        }
        
        public static string LocalizedString132 {
            get {
                return ResourceManager.GetString("R132", resourceCulture);
            }
        }
        
        public static string LocalizedString133 {
            get {
                return ResourceManager.GetString("R133", resourceCulture);
            }
        }
        
        public static string LocalizedString134 {
            get {
                return ResourceManager.GetString("R134", resourceCulture);
            }
        }
        
        public static string LocalizedString135 {
            get {
                return ResourceManager.GetString("R135", resourceCulture);
            }
        }
        
        public static string LocalizedString136 {
            get {
                return ResourceManager.GetString("R136", resourceCulture);
            }
        }
        
        public static string LocalizedString137 {
            get {
                return ResourceManager.GetString("R137", resourceCulture);
            }
        }
        
        public static string LocalizedString138 {
            get {
                return ResourceManager.GetString("R138", resourceCulture);
            }
        }
        
        public static string LocalizedString139 {
            get {
                return ResourceManager.GetString("R139", resourceCulture);
            }
        }
        
        public static string LocalizedString14 {
            get {
                return ResourceManager.GetString("R14", resourceCulture);
            }
        }
        
        public static string LocalizedString140 {
            get {
                return ResourceManager.GetString("R140", resourceCulture);
            }
        }
        
        public static string LocalizedString141 {
            get {
                return ResourceManager.GetString("R141", resourceCulture);
            }
        }
        
        public static string LocalizedString142 {
            get {
                return ResourceManager.GetString("R142", resourceCulture);
            }
        }
        
        public static string LocalizedString143 {
            get {
                return ResourceManager.GetString("R143", resourceCulture);
            }
        }
        
        public static string LocalizedString144 {
            get {
                return ResourceManager.GetString("R144", resourceCulture);
            }
        }
        
        public static string LocalizedString145 {
            get {
                return ResourceManager.GetString("R145", resourceCulture);
            }
        }
        
        public static string LocalizedString146 {
            get {
                return ResourceManager.GetString("R146", resourceCulture);
            }
        }
        
        public static string LocalizedString147 {
            get {
                return ResourceManager.GetString("R147", resourceCulture);
            }
        }
        
        public static string LocalizedString148 {
            get {
                return ResourceManager.GetString("R148", resourceCulture);
            }
        }
        
        public static string LocalizedString149 {
            get {
                return ResourceManager.GetString("R149", resourceCulture);
            }
        }
        
        public static string LocalizedString15 {
            get {
                return ResourceManager.GetString("R15", resourceCulture);
            }
        }
        
        public static string LocalizedString150 {
            get {
                return ResourceManager.GetString("R150", resourceCulture);
            }
        }
        
        public static string LocalizedString151 {
            get {
                return ResourceManager.GetString("R151", resourceCulture);
            }
        }
        
        public static string LocalizedString152 {
            get {
                return ResourceManager.GetString("R152", resourceCulture);
            }
        }
        
        public static string LocalizedString153 {
            get {
                return ResourceManager.GetString("R153", resourceCulture);
            }
        }
        
        public static string LocalizedString154 {
            get {
                return ResourceManager.GetString("R154", resourceCulture);
            }
        }
        
        public static string LocalizedString155 {
            get {
                return ResourceManager.GetString("R155", resourceCulture);
            }
        }
        
        public static string LocalizedString156 {
            get {
                return ResourceManager.GetString("R156", resourceCulture);
            }
        }
        
        public static string LocalizedString157 {
            get {
                return ResourceManager.GetString("R157", resourceCulture);
            }
        }
        
        public static string LocalizedString158 {
            get {
                return ResourceManager.GetString("R158", resourceCulture);
            }
        }
        
        public static string LocalizedString159 {
            get {
                return ResourceManager.GetString("R159", resourceCulture);
            }
        }
        
        public static string LocalizedString16 {
            get {
                return ResourceManager.GetString("R16", resourceCulture);
            }
        }
        
        public static string LocalizedString160 {
            get {
                return ResourceManager.GetString("R160", resourceCulture);
            }
        }
        
        public static string LocalizedString161 {
            get {
                return ResourceManager.GetString("R161", resourceCulture);
            }
        }
        
        public static string LocalizedString162 {
            get {
                return ResourceManager.GetString("R162", resourceCulture);
            }
        }
        
        public static string LocalizedString163 {
            get {
                return ResourceManager.GetString("R163", resourceCulture);
            }
        }
        
        public static string LocalizedString164 {
            get {
                return ResourceManager.GetString("R164", resourceCulture);
            }
        }
        
        public static string LocalizedString165 {
            get {
                return ResourceManager.GetString("R165", resourceCulture);
            }
        }
        
        public static string LocalizedString166 {
            get {
                return ResourceManager.GetString("R166", resourceCulture);
            }
        }
        
        public static string LocalizedString167 {
            get {
                return ResourceManager.GetString("R167", resourceCulture);
            }
        }
        
        public static string LocalizedString168 {
            get {
                return ResourceManager.GetString("R168", resourceCulture);
            }
        }
        
        public static string LocalizedString169 {
            get {
                return ResourceManager.GetString("R169", resourceCulture);
            }
        }
        
        public static string LocalizedString17 {
            get {
                return ResourceManager.GetString("R17", resourceCulture);
            }
        }
        
        public static string LocalizedString170 {
            get {
                return ResourceManager.GetString("R170", resourceCulture);
            }
        }
        
        public static string LocalizedString171 {
            get {
                return ResourceManager.GetString("R171", resourceCulture);
            }
        }
        
        public static string LocalizedString172 {
            get {
                return ResourceManager.GetString("R172", resourceCulture);
            }
        }
        
        public static string LocalizedString173 {
            get {
                return ResourceManager.GetString("R173", resourceCulture);
            }
        }
        
        public static string LocalizedString174 {
            get {
                return ResourceManager.GetString("R174", resourceCulture);
            }
        }
        
        public static string LocalizedString175 {
            get {
                return ResourceManager.GetString("R175", resourceCulture);
            }
        }
        
        public static string LocalizedString176 {
            get {
                return ResourceManager.GetString("R176", resourceCulture);
            }
        }
        
        public static string LocalizedString177 {
            get {
                return ResourceManager.GetString("R177", resourceCulture);
            }
        }
        
        public static string LocalizedString178 {
            get {
                return ResourceManager.GetString("R178", resourceCulture);
            }
        }
        
        public static string LocalizedString179 {
            get {
                return ResourceManager.GetString("R179", resourceCulture);
            }
        }
        
        public static string LocalizedString18 {
            get {
                return ResourceManager.GetString("R18", resourceCulture);
            }
        }
        
        public static string LocalizedString180 {
            get {
                return ResourceManager.GetString("R180", resourceCulture);
            }
        }
        
        public static string LocalizedString181 {
            get {
                return ResourceManager.GetString("R181", resourceCulture);
            }
        }
        
        public static string LocalizedString182 {
            get {
                return ResourceManager.GetString("R182", resourceCulture);
            }
        }
        
        public static string LocalizedString183 {
            get {
                return ResourceManager.GetString("R183", resourceCulture);
            }
        }
        
        public static string LocalizedString184 {
            get {
                return ResourceManager.GetString("R184", resourceCulture);
            }
        }
        
        public static string LocalizedString185 {
            get {
                return ResourceManager.GetString("R185", resourceCulture);
            }
        }
        
        public static string LocalizedString186 {
            get {
                return ResourceManager.GetString("R186", resourceCulture);
            }
        }
        
        public static string LocalizedString187 {
            get {
                return ResourceManager.GetString("R187", resourceCulture);
            }
        }
        
        public static string LocalizedString188 {
            get {
                return ResourceManager.GetString("R188", resourceCulture);
            }
        }
        
        public static string LocalizedString189 {
            get {
                return ResourceManager.GetString("R189", resourceCulture);
            }
        }
        
        public static string LocalizedString19 {
            get {
                return ResourceManager.GetString("R19", resourceCulture);
            }
        }
        
        public static string LocalizedString190 {
            get {
                return ResourceManager.GetString("R190", resourceCulture);
            }
        }
        
        public static string LocalizedString191 {
            get {
                return ResourceManager.GetString("R191", resourceCulture);
            }
        }
        
        public static string LocalizedString192 {
            get {
                return ResourceManager.GetString("R192", resourceCulture);
            }
        }
        
        public static string LocalizedString193 {
            get {
                return ResourceManager.GetString("R193", resourceCulture);
            }
        }
        
        public static string LocalizedString194 {
            get {
                return ResourceManager.GetString("R194", resourceCulture);
            }
        }
        
        public static string LocalizedString195 {
            get {
                return ResourceManager.GetString("R195", resourceCulture);
            }
        }
        
        public static string LocalizedString196 {
            get {
                return ResourceManager.GetString("R196", resourceCulture);
            }
        }
        
        public static string LocalizedString197 {
            get {
                return ResourceManager.GetString("R197", resourceCulture);
            }
        }
        
        public static string LocalizedString198 {
            get {
                return ResourceManager.GetString("R198", resourceCulture);
            }
        }
        
        public static string LocalizedString199 {
            get {
                return ResourceManager.GetString("R199", resourceCulture);
            }
        }
        
        public static string LocalizedString2 {
            get {
                return ResourceManager.GetString("R2", resourceCulture);
            }
        }
        
        public static string LocalizedString20 {
            get {
                return ResourceManager.GetString("R20", resourceCulture);
            }
        }
        
        public static string LocalizedString200 {
            get {
                return ResourceManager.GetString("R200", resourceCulture);
            }
        }
        
        public static string LocalizedString201 {
            get {
                return ResourceManager.GetString("R201", resourceCulture);
            }
        }
        
        public static string LocalizedString202 {
            get {
                return ResourceManager.GetString("R202", resourceCulture);
            }
        }
        
        public static string LocalizedString203 {
            get {
                return ResourceManager.GetString("R203", resourceCulture);
            }
        }
        
        public static string LocalizedString204 {
            get {
                return ResourceManager.GetString("R204", resourceCulture);
            }
        }
        
        public static string LocalizedString205 {
            get {
                return ResourceManager.GetString("R205", resourceCulture);
            }
        }
        
        public static string LocalizedString206 {
            get {
                return ResourceManager.GetString("R206", resourceCulture);
            }
        }
        
        public static string LocalizedString207 {
            get {
                return ResourceManager.GetString("R207", resourceCulture);
            }
        }
        
        public static string LocalizedString208 {
            get {
                return ResourceManager.GetString("R208", resourceCulture);
            }
        }
        
        public static string LocalizedString209 {
            get {
                return ResourceManager.GetString("R209", resourceCulture);
            }
        }
        
        public static string LocalizedString21 {
            get {
                return ResourceManager.GetString("R21", resourceCulture);
            }
        }
        
        public static string LocalizedString210 {
            get {
                return ResourceManager.GetString("R210", resourceCulture);
            }
        }
        
        public static string LocalizedString211 {
            get {
                return ResourceManager.GetString("R211", resourceCulture);
            }
        }
        
        public static string LocalizedString22 {
            get {
                return ResourceManager.GetString("R22", resourceCulture);
            }
        }
        
        public static string LocalizedString23 {
            get {
                return ResourceManager.GetString("R23", resourceCulture);
            }
        }
        
        public static string LocalizedString24 {
            get {
                return ResourceManager.GetString("R24", resourceCulture);
            }
        }
        
        public static string LocalizedString25 {
            get {
                return ResourceManager.GetString("R25", resourceCulture);
            }
        }
        
        public static string LocalizedString26 {
            get {
                return ResourceManager.GetString("R26", resourceCulture);
            }
        }
        
        public static string LocalizedString27 {
            get {
                return ResourceManager.GetString("R27", resourceCulture);
            }
        }
        
        public static string LocalizedString28 {
            get {
                return ResourceManager.GetString("R28", resourceCulture);
            }
        }
        
        public static string LocalizedString29 {
            get {
                return ResourceManager.GetString("R29", resourceCulture);
            }
        }
        
        public static string LocalizedString3 {
            get {
                return ResourceManager.GetString("R3", resourceCulture);
            }
        }
        
        public static string LocalizedString30 {
            get {
                return ResourceManager.GetString("R30", resourceCulture);
            }
        }
        
        public static string LocalizedString31 {
            get {
                return ResourceManager.GetString("R31", resourceCulture);
            }
        }
        
        public static string LocalizedString32 {
            get {
                return ResourceManager.GetString("R32", resourceCulture);
            }
        }
        
        public static string LocalizedString33 {
            get {
                return ResourceManager.GetString("R33", resourceCulture);
            }
        }
        
        public static string LocalizedString34 {
            get {
                return ResourceManager.GetString("R34", resourceCulture);
            }
        }
        
        public static string LocalizedString35 {
            get {
                return ResourceManager.GetString("R35", resourceCulture);
            }
        }
        
        public static string LocalizedString36 {
            get {
                return ResourceManager.GetString("R36", resourceCulture);
            }
        }
        
        public static string LocalizedString37 {
            get {
                return ResourceManager.GetString("R37", resourceCulture);
            }
        }
        
        public static string LocalizedString38 {
            get {
                return ResourceManager.GetString("R38", resourceCulture);
            }
        }
        
        public static string LocalizedString39 {
            get {
                return ResourceManager.GetString("R39", resourceCulture);
            }
        }
        
        public static string LocalizedString4 {
            get {
                return ResourceManager.GetString("R4", resourceCulture);
            }
        }
        
        public static string LocalizedString40 {
            get {
                return ResourceManager.GetString("R40", resourceCulture);
            }
        }
        
        public static string LocalizedString41 {
            get {
                return ResourceManager.GetString("R41", resourceCulture);
            }
        }
        
        public static string LocalizedString42 {
            get {
                return ResourceManager.GetString("R42", resourceCulture);
            }
        }
        
        public static string LocalizedString43 {
            get {
                return ResourceManager.GetString("R43", resourceCulture);
            }
        }
        
        public static string LocalizedString44 {
            get {
                return ResourceManager.GetString("R44", resourceCulture);
            }
        }
        
        public static string LocalizedString45 {
            get {
                return ResourceManager.GetString("R45", resourceCulture);
            }
        }
        
        public static string LocalizedString46 {
            get {
                return ResourceManager.GetString("R46", resourceCulture);
            }
        }
        
        public static string LocalizedString47 {
            get {
                return ResourceManager.GetString("R47", resourceCulture);
            }
        }
        
        public static string LocalizedString48 {
            get {
                return ResourceManager.GetString("R48", resourceCulture);
            }
        }
        
        public static string LocalizedString49 {
            get {
                return ResourceManager.GetString("R49", resourceCulture);
            }
        }
        
        public static string LocalizedString5 {
            get {
                return ResourceManager.GetString("R5", resourceCulture);
            }
        }
        
        public static string LocalizedString50 {
            get {
                return ResourceManager.GetString("R50", resourceCulture);
            }
        }
        
        public static string LocalizedString51 {
            get {
                return ResourceManager.GetString("R51", resourceCulture);
            }
        }
        
        public static string LocalizedString52 {
            get {
                return ResourceManager.GetString("R52", resourceCulture);
            }
        }
        
        public static string LocalizedString53 {
            get {
                return ResourceManager.GetString("R53", resourceCulture);
            }
        }
        
        public static string LocalizedString54 {
            get {
                return ResourceManager.GetString("R54", resourceCulture);
            }
        }
        
        public static string LocalizedString55 {
            get {
                return ResourceManager.GetString("R55", resourceCulture);
            }
        }
        
        public static string LocalizedString56 {
            get {
                return ResourceManager.GetString("R56", resourceCulture);
            }
        }
        
        public static string LocalizedString57 {
            get {
                return ResourceManager.GetString("R57", resourceCulture);
            }
        }
        
        public static string LocalizedString58 {
            get {
                return ResourceManager.GetString("R58", resourceCulture);
            }
        }
        
        public static string LocalizedString59 {
            get {
                return ResourceManager.GetString("R59", resourceCulture);
            }
        }
        
        public static string LocalizedString6 {
            get {
                return ResourceManager.GetString("R6", resourceCulture);
            }
        }
        
        public static string LocalizedString60 {
            get {
                return ResourceManager.GetString("R60", resourceCulture);
            }
        }
        
        public static string LocalizedString61 {
            get {
                return ResourceManager.GetString("R61", resourceCulture);
            }
        }
        
        public static string LocalizedString62 {
            get {
                return ResourceManager.GetString("R62", resourceCulture);
            }
        }
        
        public static string LocalizedString63 {
            get {
                return ResourceManager.GetString("R63", resourceCulture);
            }
        }
        
        public static string LocalizedString64 {
            get {
                return ResourceManager.GetString("R64", resourceCulture);
            }
        }
        
        public static string LocalizedString65 {
            get {
                return ResourceManager.GetString("R65", resourceCulture);
            }
        }
        
        public static string LocalizedString66 {
            get {
                return ResourceManager.GetString("R66", resourceCulture);
            }
        }
        
        public static string LocalizedString67 {
            get {
                return ResourceManager.GetString("R67", resourceCulture);
            }
        }
        
        public static string LocalizedString68 {
            get {
                return ResourceManager.GetString("R68", resourceCulture);
            }
        }
        
        public static string LocalizedString69 {
            get {
                return ResourceManager.GetString("R69", resourceCulture);
            }
        }
        
        public static string LocalizedString7 {
            get {
                return ResourceManager.GetString("R7", resourceCulture);
            }
        }
        
        public static string LocalizedString70 {
            get {
                return ResourceManager.GetString("R70", resourceCulture);
            }
        }
        
        public static string LocalizedString71 {
            get {
                return ResourceManager.GetString("R71", resourceCulture);
            }
        }
        
        public static string LocalizedString72 {
            get {
                return ResourceManager.GetString("R72", resourceCulture);
            }
        }
        
        public static string LocalizedString73 {
            get {
                return ResourceManager.GetString("R73", resourceCulture);
            }
        }
        
        public static string LocalizedString74 {
            get {
                return ResourceManager.GetString("R74", resourceCulture);
            }
        }
        
        public static string LocalizedString75 {
            get {
                return ResourceManager.GetString("R75", resourceCulture);
            }
        }
        
        public static string LocalizedString76 {
            get {
                return ResourceManager.GetString("R76", resourceCulture);
            }
        }
        
        public static string LocalizedString77 {
            get {
                return ResourceManager.GetString("R77", resourceCulture);
            }
        }
        
        public static string LocalizedString78 {
            get {
                return ResourceManager.GetString("R78", resourceCulture);
            }
        }
        
        public static string LocalizedString79 {
            get {
                return ResourceManager.GetString("R79", resourceCulture);
            }
        }
        
        public static string LocalizedString8 {
            get {
                return ResourceManager.GetString("R8", resourceCulture);
            }
        }
        
        public static string LocalizedString80 {
            get {
                return ResourceManager.GetString("R80", resourceCulture);
            }
        }
        
        public static string LocalizedString81 {
            get {
                return ResourceManager.GetString("R81", resourceCulture);
            }
        }
        
        public static string LocalizedString82 {
            get {
                return ResourceManager.GetString("R82", resourceCulture);
            }
        }
        
        public static string LocalizedString83 {
            get {
                return ResourceManager.GetString("R83", resourceCulture);
            }
        }
        
        public static string LocalizedString84 {
            get {
                return ResourceManager.GetString("R84", resourceCulture);
            }
        }
        
        public static string LocalizedString85 {
            get {
                return ResourceManager.GetString("R85", resourceCulture);
            }
        }
        
        public static string LocalizedString86 {
            get {
                return ResourceManager.GetString("R86", resourceCulture);
            }
        }
        
        public static string LocalizedString87 {
            get {
                return ResourceManager.GetString("R87", resourceCulture);
            }
        }
        
        public static string LocalizedString88 {
            get {
                return ResourceManager.GetString("R88", resourceCulture);
            }
        }
        
        public static string LocalizedString89 {
            get {
                return ResourceManager.GetString("R89", resourceCulture);
            }
        }
        
        public static string LocalizedString9 {
            get {
                return ResourceManager.GetString("R9", resourceCulture);
            }
        }
        
        public static string LocalizedString90 {
            get {
                return ResourceManager.GetString("R90", resourceCulture);
            }
        }
        
        public static string LocalizedString91 {
            get {
                return ResourceManager.GetString("R91", resourceCulture);
            }
        }
        
        public static string LocalizedString92 {
            get {
                return ResourceManager.GetString("R92", resourceCulture);
            }
        }
        
        public static string LocalizedString93 {
            get {
                return ResourceManager.GetString("R93", resourceCulture);
            }
        }
        
        public static string LocalizedString94 {
            get {
                return ResourceManager.GetString("R94", resourceCulture);
            }
        }
        
        public static string LocalizedString95 {
            get {
                return ResourceManager.GetString("R95", resourceCulture);
            }
        }
        
        public static string LocalizedString96 {
            get {
                return ResourceManager.GetString("R96", resourceCulture);
            }
        }
        
        public static string LocalizedString97 {
            get {
                return ResourceManager.GetString("R97", resourceCulture);
            }
        }
        
        public static string LocalizedString98 {
            get {
                return ResourceManager.GetString("R98", resourceCulture);
            }
        }
        
        public static string LocalizedString99 {
            get {
                return ResourceManager.GetString("R99", resourceCulture);
            }
        }
    }
}
