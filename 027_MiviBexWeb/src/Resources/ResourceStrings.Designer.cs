namespace Resources {
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "1" +
            "1.0.0.0")]
    internal class ResourceStrings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal ResourceStrings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("MiviBex.Web.Resource.res", typeof(ResourceStrings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string Message65001 {
            get {
                return ResourceManager.GetString("R65001", resourceCulture);
            }
        }

        internal static string Message65002 {
            get {
                return ResourceManager.GetString("R65002", resourceCulture);
            }
        }

        internal static string Message65003 {
            get {
                return ResourceManager.GetString("R65003", resourceCulture);
            }
        }

        internal static string Message65004 {
            get {
                return ResourceManager.GetString("R65004", resourceCulture);
            }
        }

        internal static string Message65005 {
            get {
                return ResourceManager.GetString("R65005", resourceCulture);
            }
        }

        internal static string Message65006 {
            get {
                return ResourceManager.GetString("R65006", resourceCulture);
            }
        }

        internal static string Message65007 {
            get {
                return ResourceManager.GetString("R65007", resourceCulture);
            }
        }

        internal static string Message65008 {
            get {
                return ResourceManager.GetString("R65008", resourceCulture);
            }
        }

        internal static string Message65009 {
            get {
                return ResourceManager.GetString("R65009", resourceCulture);
            }
        }

        internal static string Message65010 {
            get {
                return ResourceManager.GetString("R65010", resourceCulture);
            }
        }

        internal static string Message65011 {
            get {
                return ResourceManager.GetString("R65011", resourceCulture);
            }
        }

        internal static string Message65012 {
            get {
                return ResourceManager.GetString("R65012", resourceCulture);
            }
        }

        internal static string Message65013 {
            get {
                return ResourceManager.GetString("R65013", resourceCulture);
            }
        }

        internal static string Message65014 {
            get {
                return ResourceManager.GetString("R65014", resourceCulture);
            }
        }

        internal static string Message65015 {
            get {
                return ResourceManager.GetString("R65015", resourceCulture);
            }
        }

        internal static string Message65016 {
            get {
                return ResourceManager.GetString("R65016", resourceCulture);
            }
        }

        internal static string Message65017 {
            get {
                return ResourceManager.GetString("R65017", resourceCulture);
            }
        }

        internal static string Message65018 {
            get {
                return ResourceManager.GetString("R65018", resourceCulture);
            }
        }

        internal static string Message65019 {
            get {
                return ResourceManager.GetString("R65019", resourceCulture);
            }
        }

        internal static string Message65020 {
            get {
                return ResourceManager.GetString("R65020", resourceCulture);
            }
        }

        internal static string Message65021 {
            get {
                return ResourceManager.GetString("R65021", resourceCulture);
            }
        }

        internal static string Message65022 {
            get {
                return ResourceManager.GetString("R65022", resourceCulture);
            }
        }

        internal static string Message65023 {
            get {
                return ResourceManager.GetString("R65023", resourceCulture);
            }
        }

        internal static string Message65024 {
            get {
                return ResourceManager.GetString("R65024", resourceCulture);
            }
        }

        internal static string Message65025 {
            get {
                return ResourceManager.GetString("R65025", resourceCulture);
            }
        }

        internal static string Message65026 {
            get {
                return ResourceManager.GetString("R65026", resourceCulture);
            }
        }

        internal static string Message65027 {
            get {
                return ResourceManager.GetString("R65027", resourceCulture);
            }
        }

        internal static string Message65028 {
            get {
                return ResourceManager.GetString("R65028", resourceCulture);
            }
        }

        internal static string Message65029 {
            get {
                return ResourceManager.GetString("R65029", resourceCulture);
            }
        }

        internal static string Message65030 {
            get {
                return ResourceManager.GetString("R65030", resourceCulture);
            }
        }

        internal static string Message65031 {
            get {
                return ResourceManager.GetString("R65031", resourceCulture);
            }
        }

        internal static string Message65032 {
            get {
                return ResourceManager.GetString("R65032", resourceCulture);
            }
        }

        internal static string Message65033 {
            get {
                return ResourceManager.GetString("R65033", resourceCulture);
            }
        }

        internal static string Message65034 {
            get {
                return ResourceManager.GetString("R65034", resourceCulture);
            }
        }

        internal static string Message65035 {
            get {
                return ResourceManager.GetString("R65035", resourceCulture);
            }
        }

        internal static string Message65036 {
            get {
                return ResourceManager.GetString("R65036", resourceCulture);
            }
        }

        internal static string Message65037 {
            get {
                return ResourceManager.GetString("R65037", resourceCulture);
            }
        }

        internal static string Message65038 {
            get {
                return ResourceManager.GetString("R65038", resourceCulture);
            }
        }

        internal static string Message65039 {
            get {
                return ResourceManager.GetString("R65039", resourceCulture);
            }
        }

        internal static string Message65040 {
            get {
                return ResourceManager.GetString("R65040", resourceCulture);
            }
        }

        internal static string Message65041 {
            get {
                return ResourceManager.GetString("R65041", resourceCulture);
            }
        }

        internal static string Message65042 {
            get {
                return ResourceManager.GetString("R65042", resourceCulture);
            }
        }

        internal static string Message65043 {
            get {
                return ResourceManager.GetString("R65043", resourceCulture);
            }
        }

        internal static string Message65044 {
            get {
                return ResourceManager.GetString("R65044", resourceCulture);
            }
        }

        internal static string Message65045 {
            get {
                return ResourceManager.GetString("R65045", resourceCulture);
            }
        }

        internal static string Message65046 {
            get {
                return ResourceManager.GetString("R65046", resourceCulture);
            }
        }

        internal static string Message65047 {
            get {
                return ResourceManager.GetString("R65047", resourceCulture);
            }
        }

        internal static string Message65048 {
            get {
                return ResourceManager.GetString("R65048", resourceCulture);
            }
        }

        internal static string Message65049 {
            get {
                return ResourceManager.GetString("R65049", resourceCulture);
            }
        }

        internal static string Message65050 {
            get {
                return ResourceManager.GetString("R65050", resourceCulture);
            }
        }

        internal static string Message65051 {
            get {
                return ResourceManager.GetString("R65051", resourceCulture);
            }
        }

        internal static string Message65052 {
            get {
                return ResourceManager.GetString("R65052", resourceCulture);
            }
        }

        internal static string Message65053 {
            get {
                return ResourceManager.GetString("R65053", resourceCulture);
            }
        }

        internal static string Message65054 {
            get {
                return ResourceManager.GetString("R65054", resourceCulture);
            }
        }

        internal static string Message65055 {
            get {
                return ResourceManager.GetString("R65055", resourceCulture);
            }
        }

        internal static string Message65056 {
            get {
                return ResourceManager.GetString("R65056", resourceCulture);
            }
        }

        internal static string Message65057 {
            get {
                return ResourceManager.GetString("R65057", resourceCulture);
            }
        }

        internal static string Message65058 {
            get {
                return ResourceManager.GetString("R65058", resourceCulture);
            }
        }

        internal static string Message65059 {
            get {
                return ResourceManager.GetString("R65059", resourceCulture);
            }
        }

        internal static string Message65060 {
            get {
                return ResourceManager.GetString("R65060", resourceCulture);
            }
        }

        internal static string Message65061 {
            get {
                return ResourceManager.GetString("R65061", resourceCulture);
            }
        }

        internal static string Message65062 {
            get {
                return ResourceManager.GetString("R65062", resourceCulture);
            }
        }

        internal static string Message65063 {
            get {
                return ResourceManager.GetString("R65063", resourceCulture);
            }
        }

        internal static string Message65064 {
            get {
                return ResourceManager.GetString("R65064", resourceCulture);
            }
        }

        internal static string Message65065 {
            get {
                return ResourceManager.GetString("R65065", resourceCulture);
            }
        }

        internal static string Message65066 {
            get {
                return ResourceManager.GetString("R65066", resourceCulture);
            }
        }

        internal static string Message65067 {
            get {
                return ResourceManager.GetString("R65067", resourceCulture);
            }
        }

        internal static string Message65068 {
            get {
                return ResourceManager.GetString("R65068", resourceCulture);
            }
        }

        internal static string Message65069 {
            get {
                return ResourceManager.GetString("R65069", resourceCulture);
            }
        }

        internal static string Message65070 {
            get {
                return ResourceManager.GetString("R65070", resourceCulture);
            }
        }

        internal static string Message65071 {
            get {
                return ResourceManager.GetString("R65071", resourceCulture);
            }
        }

        internal static string Message65072 {
            get {
                return ResourceManager.GetString("R65072", resourceCulture);
            }
        }

        internal static string Message65073 {
            get {
                return ResourceManager.GetString("R65073", resourceCulture);
            }
        }

        internal static string Message65074 {
            get {
                return ResourceManager.GetString("R65074", resourceCulture);
            }
        }

        internal static string Message65075 {
            get {
                return ResourceManager.GetString("R65075", resourceCulture);
            }
        }

        internal static string Message65076 {
            get {
                return ResourceManager.GetString("R65076", resourceCulture);
            }
        }

        internal static string Message65077 {
            get {
                return ResourceManager.GetString("R65077", resourceCulture);
            }
        }

        internal static string Message65078 {
            get {
                return ResourceManager.GetString("R65078", resourceCulture);
            }
        }

        internal static string Message65079 {
            get {
                return ResourceManager.GetString("R65079", resourceCulture);
            }
        }

        internal static string Message65080 {
            get {
                return ResourceManager.GetString("R65080", resourceCulture);
            }
        }

        internal static string Message65081 {
            get {
                return ResourceManager.GetString("R65081", resourceCulture);
            }
        }

        internal static string Message65082 {
            get {
                return ResourceManager.GetString("R65082", resourceCulture);
            }
        }

        internal static string Message65083 {
            get {
                return ResourceManager.GetString("R65083", resourceCulture);
            }
        }

        internal static string Message65084 {
            get {
                return ResourceManager.GetString("R65084", resourceCulture);
            }
        }

        internal static string Message65085 {
            get {
                return ResourceManager.GetString("R65085", resourceCulture);
            }
        }

        internal static string Message65086 {
            get {
                return ResourceManager.GetString("R65086", resourceCulture);
            }
        }

        internal static string Message65087 {
            get {
                return ResourceManager.GetString("R65087", resourceCulture);
            }
        }

        internal static string Message65088 {
            get {
                return ResourceManager.GetString("R65088", resourceCulture);
            }
        }

        internal static string Message65089 {
            get {
                return ResourceManager.GetString("R65089", resourceCulture);
            }
        }

        internal static string Message65090 {
            get {
                return ResourceManager.GetString("R65090", resourceCulture);
            }
        }

        internal static string Message65091 {
            get {
                return ResourceManager.GetString("R65091", resourceCulture);
            }
        }

        internal static string Message65092 {
            get {
                return ResourceManager.GetString("R65092", resourceCulture);
            }
        }

        internal static string Message65093 {
            get {
                return ResourceManager.GetString("R65093", resourceCulture);
            }
        }

        internal static string Message65094 {
            get {
                return ResourceManager.GetString("R65094", resourceCulture);
            }
        }

        internal static string Message65095 {
            get {
                return ResourceManager.GetString("R65095", resourceCulture);
            }
        }

        internal static string Message65096 {
            get {
                return ResourceManager.GetString("R65096", resourceCulture);
            }
        }

        internal static string Message65097 {
            get {
                return ResourceManager.GetString("R65097", resourceCulture);
            }
        }

        internal static string Message65098 {
            get {
                return ResourceManager.GetString("R65098", resourceCulture);
            }
        }

        internal static string Message65099 {
            get {
                return ResourceManager.GetString("R65099", resourceCulture);
            }
        }

        internal static string Message65100 {
            get {
                return ResourceManager.GetString("R65100", resourceCulture);
            }
        }

        internal static string Message65101 {
            get {
                return ResourceManager.GetString("R65101", resourceCulture);
            }
        }

        internal static string Message65102 {
            get {
                return ResourceManager.GetString("R65102", resourceCulture);
            }
        }

        internal static string Message65103 {
            get {
                return ResourceManager.GetString("R65103", resourceCulture);
            }
        }

        internal static string Message65104 {
            get {
                return ResourceManager.GetString("R65104", resourceCulture);
            }
        }

        internal static string Message65105 {
            get {
                return ResourceManager.GetString("R65105", resourceCulture);
            }
        }

        internal static string Message65106 {
            get {
                return ResourceManager.GetString("R65106", resourceCulture);
            }
        }

        internal static string Message65107 {
            get {
                return ResourceManager.GetString("R65107", resourceCulture);
            }
        }

        internal static string Message65108 {
            get {
                return ResourceManager.GetString("R65108", resourceCulture);
            }
        }

        internal static string Message65109 {
            get {
                return ResourceManager.GetString("R65109", resourceCulture);
            }
        }

        internal static string Message65110 {
            get {
                return ResourceManager.GetString("R65110", resourceCulture);
            }
        }

        internal static string Message65111 {
            get {
                return ResourceManager.GetString("R65111", resourceCulture);
            }
        }

        internal static string Message65112 {
            get {
                return ResourceManager.GetString("R65112", resourceCulture);
            }
        }

        internal static string Message65113 {
            get {
                return ResourceManager.GetString("R65113", resourceCulture);
            }
        }

        internal static string Message65114 {
            get {
                return ResourceManager.GetString("R65114", resourceCulture);
            }
        }

        internal static string Message65115 {
            get {
                return ResourceManager.GetString("R65115", resourceCulture);
            }
        }

        internal static string Message65116 {
            get {
                return ResourceManager.GetString("R65116", resourceCulture);
            }
        }

        internal static string Message65117 {
            get {
                return ResourceManager.GetString("R65117", resourceCulture);
            }
        }

        internal static string Message65118 {
            get {
                return ResourceManager.GetString("R65118", resourceCulture);
            }
        }

        internal static string Message65119 {
            get {
                return ResourceManager.GetString("R65119", resourceCulture);
            }
        }

        internal static string Message65120 {
            get {
                return ResourceManager.GetString("R65120", resourceCulture);
            }
        }

        internal static string Message65121 {
            get {
                return ResourceManager.GetString("R65121", resourceCulture);
            }
        }

        internal static string Message65122 {
            get {
                return ResourceManager.GetString("R65122", resourceCulture);
            }
        }

        internal static string Message65123 {
            get {
                return ResourceManager.GetString("R65123", resourceCulture);
            }
        }

        internal static string Message65124 {
            get {
                return ResourceManager.GetString("R65124", resourceCulture);
            }
        }

        internal static string Message65125 {
            get {
                return ResourceManager.GetString("R65125", resourceCulture);
            }
        }

        internal static string Message65126 {
            get {
                return ResourceManager.GetString("R65126", resourceCulture);
            }
        }

        internal static string Message65127 {
            get {
                return ResourceManager.GetString("R65127", resourceCulture);
            }
        }

        internal static string Message65128 {
            get {
                return ResourceManager.GetString("R65128", resourceCulture);
            }
        }

        internal static string Message65129 {
            get {
                return ResourceManager.GetString("R65129", resourceCulture);
            }
        }

        internal static string Message65130 {
            get {
                return ResourceManager.GetString("R65130", resourceCulture);
            }
        }

        internal static string Message65131 {
            get {
                return ResourceManager.GetString("R65131", resourceCulture);
            }
        }

        internal static string Message65132 {
            get {
                return ResourceManager.GetString("R65132", resourceCulture);
            }
        }

        internal static string Message65133 {
            get {
                return ResourceManager.GetString("R65133", resourceCulture);
            }
        }

        internal static string Message65134 {
            get {
                return ResourceManager.GetString("R65134", resourceCulture);
            }
        }

        internal static string Message65135 {
            get {
                return ResourceManager.GetString("R65135", resourceCulture);
            }
        }

        internal static string Message65136 {
            get {
                return ResourceManager.GetString("R65136", resourceCulture);
            }
        }

        internal static string Message65137 {
            get {
                return ResourceManager.GetString("R65137", resourceCulture);
            }
        }

        internal static string Message65138 {
            get {
                return ResourceManager.GetString("R65138", resourceCulture);
            }
        }

        internal static string Message65139 {
            get {
                return ResourceManager.GetString("R65139", resourceCulture);
            }
        }

        internal static string Message65140 {
            get {
                return ResourceManager.GetString("R65140", resourceCulture);
            }
        }

        internal static string Message65141 {
            get {
                return ResourceManager.GetString("R65141", resourceCulture);
            }
        }

        internal static string Message65142 {
            get {
                return ResourceManager.GetString("R65142", resourceCulture);
            }
        }

        internal static string Message65143 {
            get {
                return ResourceManager.GetString("R65143", resourceCulture);
            }
        }

        internal static string Message65144 {
            get {
                return ResourceManager.GetString("R65144", resourceCulture);
            }
        }

        internal static string Message65145 {
            get {
                return ResourceManager.GetString("R65145", resourceCulture);
            }
        }

        internal static string Message65146 {
            get {
                return ResourceManager.GetString("R65146", resourceCulture);
            }
        }

        internal static string Message65147 {
            get {
                return ResourceManager.GetString("R65147", resourceCulture);
            }
        }

        internal static string Message65148 {
            get {
                return ResourceManager.GetString("R65148", resourceCulture);
            }
        }

        internal static string Message65149 {
            get {
                return ResourceManager.GetString("R65149", resourceCulture);
            }
        }

        internal static string Message65150 {
            get {
                return ResourceManager.GetString("R65150", resourceCulture);
            }
        }

        internal static string Message65151 {
            get {
                return ResourceManager.GetString("R65151", resourceCulture);
            }
        }

        internal static string Message65152 {
            get {
                return ResourceManager.GetString("R65152", resourceCulture);
            }
        }

        internal static string Message65153 {
            get {
                return ResourceManager.GetString("R65153", resourceCulture);
            }
        }

        internal static string Message65154 {
            get {
                return ResourceManager.GetString("R65154", resourceCulture);
            }
        }

        internal static string Message65155 {
            get {
                return ResourceManager.GetString("R65155", resourceCulture);
            }
        }

        internal static string Message65156 {
            get {
                return ResourceManager.GetString("R65156", resourceCulture);
            }
        }

        internal static string Message65157 {
            get {
                return ResourceManager.GetString("R65157", resourceCulture);
            }
        }

        internal static string Message65158 {
            get {
                return ResourceManager.GetString("R65158", resourceCulture);
            }
        }

        internal static string Message65159 {
            get {
                return ResourceManager.GetString("R65159", resourceCulture);
            }
        }

        internal static string Message65160 {
            get {
                return ResourceManager.GetString("R65160", resourceCulture);
            }
        }

        internal static string Message65161 {
            get {
                return ResourceManager.GetString("R65161", resourceCulture);
            }
        }

        internal static string Message65162 {
            get {
                return ResourceManager.GetString("R65162", resourceCulture);
            }
        }

        internal static string Message65163 {
            get {
                return ResourceManager.GetString("R65163", resourceCulture);
            }
        }

        internal static string Message65164 {
            get {
                return ResourceManager.GetString("R65164", resourceCulture);
            }
        }

        internal static string Message65165 {
            get {
                return ResourceManager.GetString("R65165", resourceCulture);
            }
        }

        internal static string Message65166 {
            get {
                return ResourceManager.GetString("R65166", resourceCulture);
            }
        }

        internal static string Message65167 {
            get {
                return ResourceManager.GetString("R65167", resourceCulture);
            }
        }

        internal static string Message65168 {
            get {
                return ResourceManager.GetString("R65168", resourceCulture);
            }
        }

        internal static string Message65169 {
            get {
                return ResourceManager.GetString("R65169", resourceCulture);
            }
        }

        internal static string Message65170 {
            get {
                return ResourceManager.GetString("R65170", resourceCulture);
            }
        }

        internal static string Message65171 {
            get {
                return ResourceManager.GetString("R65171", resourceCulture);
            }
        }

        internal static string Message65172 {
            get {
                return ResourceManager.GetString("R65172", resourceCulture);
            }
        }

        internal static string Message65173 {
            get {
                return ResourceManager.GetString("R65173", resourceCulture);
            }
        }

        internal static string Message65174 {
            get {
                return ResourceManager.GetString("R65174", resourceCulture);
            }
        }

        internal static string Message65175 {
            get {
                return ResourceManager.GetString("R65175", resourceCulture);
            }
        }

        internal static string Message65176 {
            get {
                return ResourceManager.GetString("R65176", resourceCulture);
            }
        }

        internal static string Message65177 {
            get {
                return ResourceManager.GetString("R65177", resourceCulture);
            }
        }

        internal static string Message65178 {
            get {
                return ResourceManager.GetString("R65178", resourceCulture);
            }
        }

        internal static string Message65179 {
            get {
                return ResourceManager.GetString("R65179", resourceCulture);
            }
        }

        internal static string Message65180 {
            get {
                return ResourceManager.GetString("R65180", resourceCulture);
            }
        }

        internal static string Message65181 {
            get {
                return ResourceManager.GetString("R65181", resourceCulture);
            }
        }

        internal static string Message65182 {
            get {
                return ResourceManager.GetString("R65182", resourceCulture);
            }
        }

        internal static string Message65183 {
            get {
                return ResourceManager.GetString("R65183", resourceCulture);
            }
        }

        internal static string Message65184 {
            get {
                return ResourceManager.GetString("R65184", resourceCulture);
            }
        }

        internal static string Message65185 {
            get {
                return ResourceManager.GetString("R65185", resourceCulture);
            }
        }

        internal static string Message65186 {
            get {
                return ResourceManager.GetString("R65186", resourceCulture);
            }
        }

        internal static string Message65187 {
            get {
                return ResourceManager.GetString("R65187", resourceCulture);
            }
        }

        internal static string Message65188 {
            get {
                return ResourceManager.GetString("R65188", resourceCulture);
            }
        }

        internal static string Message65189 {
            get {
                return ResourceManager.GetString("R65189", resourceCulture);
            }
        }

        internal static string Message65190 {
            get {
                return ResourceManager.GetString("R65190", resourceCulture);
            }
        }

        internal static string Message65191 {
            get {
                return ResourceManager.GetString("R65191", resourceCulture);
            }
        }

        internal static string Message65192 {
            get {
                return ResourceManager.GetString("R65192", resourceCulture);
            }
        }

        internal static string Message65193 {
            get {
                return ResourceManager.GetString("R65193", resourceCulture);
            }
        }

        internal static string Message65194 {
            get {
                return ResourceManager.GetString("R65194", resourceCulture);
            }
        }

        internal static string Message65195 {
            get {
                return ResourceManager.GetString("R65195", resourceCulture);
            }
        }

        internal static string Message65196 {
            get {
                return ResourceManager.GetString("R65196", resourceCulture);
            }
        }

        internal static string Message65197 {
            get {
                return ResourceManager.GetString("R65197", resourceCulture);
            }
        }

        internal static string Message65198 {
            get {
                return ResourceManager.GetString("R65198", resourceCulture);
            }
        }

        internal static string Message65199 {
            get {
                return ResourceManager.GetString("R65199", resourceCulture);
            }
        }

        internal static string Message65200 {
            get {
                return ResourceManager.GetString("R65200", resourceCulture);
            }
        }

        internal static string Message65201 {
            get {
                return ResourceManager.GetString("R65201", resourceCulture);
            }
        }

        internal static string Message65202 {
            get {
                return ResourceManager.GetString("R65202", resourceCulture);
            }
        }

        internal static string Message65203 {
            get {
                return ResourceManager.GetString("R65203", resourceCulture);
            }
        }

        internal static string Message65204 {
            get {
                return ResourceManager.GetString("R65204", resourceCulture);
            }
        }

        internal static string Message65205 {
            get {
                return ResourceManager.GetString("R65205", resourceCulture);
            }
        }

        internal static string Message65206 {
            get {
                return ResourceManager.GetString("R65206", resourceCulture);
            }
        }

        internal static string Message65207 {
            get {
                return ResourceManager.GetString("R65207", resourceCulture);
            }
        }

        internal static string Message65208 {
            get {
                return ResourceManager.GetString("R65208", resourceCulture);
            }
        }

        internal static string Message65209 {
            get {
                return ResourceManager.GetString("R65209", resourceCulture);
            }
        }

        internal static string Message65210 {
            get {
                return ResourceManager.GetString("R65210", resourceCulture);
            }
        }

        internal static string Message65211 {
            get {
                return ResourceManager.GetString("R65211", resourceCulture);
            }
        }

        internal static string Message65212 {
            get {
                return ResourceManager.GetString("R65212", resourceCulture);
            }
        }

        internal static string Message65213 {
            get {
                return ResourceManager.GetString("R65213", resourceCulture);
            }
        }

        internal static string Message65214 {
            get {
                return ResourceManager.GetString("R65214", resourceCulture);
            }
        }

        internal static string Message65215 {
            get {
                return ResourceManager.GetString("R65215", resourceCulture);
            }
        }

        internal static string Message65216 {
            get {
                return ResourceManager.GetString("R65216", resourceCulture);
            }
        }

        internal static string Message65217 {
            get {
                return ResourceManager.GetString("R65217", resourceCulture);
            }
        }

        internal static string Message65218 {
            get {
                return ResourceManager.GetString("R65218", resourceCulture);
            }
        }

        internal static string Message65219 {
            get {
                return ResourceManager.GetString("R65219", resourceCulture);
            }
        }

        internal static string Message65220 {
            get {
                return ResourceManager.GetString("R65220", resourceCulture);
            }
        }

        internal static string Message65221 {
            get {
                return ResourceManager.GetString("R65221", resourceCulture);
            }
        }

        internal static string Message65222 {
            get {
                return ResourceManager.GetString("R65222", resourceCulture);
            }
        }

        internal static string Message65223 {
            get {
                return ResourceManager.GetString("R65223", resourceCulture);
            }
        }

        internal static string Message65224 {
            get {
                return ResourceManager.GetString("R65224", resourceCulture);
            }
        }

        internal static string Message65225 {
            get {
                return ResourceManager.GetString("R65225", resourceCulture);
            }
        }

        internal static string Message65226 {
            get {
                return ResourceManager.GetString("R65226", resourceCulture);
            }
        }

        internal static string Message65227 {
            get {
                return ResourceManager.GetString("R65227", resourceCulture);
            }
        }

        internal static string Message65228 {
            get {
                return ResourceManager.GetString("R65228", resourceCulture);
            }
        }

        internal static string Message65229 {
            get {
                return ResourceManager.GetString("R65229", resourceCulture);
            }
        }

        internal static string Message65230 {
            get {
                return ResourceManager.GetString("R65230", resourceCulture);
            }
        }

        internal static string Message65231 {
            get {
                return ResourceManager.GetString("R65231", resourceCulture);
            }
        }

        internal static string Message65232 {
            get {
                return ResourceManager.GetString("R65232", resourceCulture);
            }
        }

        internal static string Message65233 {
            get {
                return ResourceManager.GetString("R65233", resourceCulture);
            }
        }

        internal static string Message65234 {
            get {
                return ResourceManager.GetString("R65234", resourceCulture);
            }
        }

        internal static string Message65235 {
            get {
                return ResourceManager.GetString("R65235", resourceCulture);
            }
        }

        internal static string Message65236 {
            get {
                return ResourceManager.GetString("R65236", resourceCulture);
            }
        }

        internal static string Message65237 {
            get {
                return ResourceManager.GetString("R65237", resourceCulture);
            }
        }

        internal static string Message65238 {
            get {
                return ResourceManager.GetString("R65238", resourceCulture);
            }
        }

        internal static string Message65239 {
            get {
                return ResourceManager.GetString("R65239", resourceCulture);
            }
        }

        internal static string Message65240 {
            get {
                return ResourceManager.GetString("R65240", resourceCulture);
            }
        }

        internal static string Message65241 {
            get {
                return ResourceManager.GetString("R65241", resourceCulture);
            }
        }

        internal static string Message65242 {
            get {
                return ResourceManager.GetString("R65242", resourceCulture);
            }
        }

        internal static string Message65243 {
            get {
                return ResourceManager.GetString("R65243", resourceCulture);
            }
        }

        internal static string Message65244 {
            get {
                return ResourceManager.GetString("R65244", resourceCulture);
            }
        }

        internal static string Message65245 {
            get {
                return ResourceManager.GetString("R65245", resourceCulture);
            }
        }

        internal static string Message65246 {
            get {
                return ResourceManager.GetString("R65246", resourceCulture);
            }
        }

        internal static string Message65247 {
            get {
                return ResourceManager.GetString("R65247", resourceCulture);
            }
        }

        internal static string Message65248 {
            get {
                return ResourceManager.GetString("R65248", resourceCulture);
            }
        }

        internal static string Message65249 {
            get {
                return ResourceManager.GetString("R65249", resourceCulture);
            }
        }

        internal static string Message65250 {
            get {
                return ResourceManager.GetString("R65250", resourceCulture);
            }
        }

        internal static string Message65251 {
            get {
                return ResourceManager.GetString("R65251", resourceCulture);
            }
        }

        internal static string Message65252 {
            get {
                return ResourceManager.GetString("R65252", resourceCulture);
            }
        }

        internal static string Message65253 {
            get {
                return ResourceManager.GetString("R65253", resourceCulture);
            }
        }

        internal static string Message65254 {
            get {
                return ResourceManager.GetString("R65254", resourceCulture);
            }
        }

        internal static string Message65255 {
            get {
                return ResourceManager.GetString("R65255", resourceCulture);
            }
        }

        internal static string Message65256 {
            get {
                return ResourceManager.GetString("R65256", resourceCulture);
            }
        }

        internal static string Message65257 {
            get {
                return ResourceManager.GetString("R65257", resourceCulture);
            }
        }

        internal static string Message65258 {
            get {
                return ResourceManager.GetString("R65258", resourceCulture);
            }
        }

        internal static string Message65259 {
            get {
                return ResourceManager.GetString("R65259", resourceCulture);
            }
        }

        internal static string Message65260 {
            get {
                return ResourceManager.GetString("R65260", resourceCulture);
            }
        }

        internal static string Message65261 {
            get {
                return ResourceManager.GetString("R65261", resourceCulture);
            }
        }

        internal static string Message65262 {
            get {
                return ResourceManager.GetString("R65262", resourceCulture);
            }
        }

        internal static string Message65263 {
            get {
                return ResourceManager.GetString("R65263", resourceCulture);
            }
        }

        internal static string Message65264 {
            get {
                return ResourceManager.GetString("R65264", resourceCulture);
            }
        }

        internal static string Message65265 {
            get {
                return ResourceManager.GetString("R65265", resourceCulture);
            }
        }

        internal static string Message65266 {
            get {
                return ResourceManager.GetString("R65266", resourceCulture);
            }
        }

        internal static string Message65267 {
            get {
                return ResourceManager.GetString("R65267", resourceCulture);
            }
        }

        internal static string Message65268 {
            get {
                return ResourceManager.GetString("R65268", resourceCulture);
            }
        }

        internal static string Message65269 {
            get {
                return ResourceManager.GetString("R65269", resourceCulture);
            }
        }

        internal static string Message65270 {
            get {
                return ResourceManager.GetString("R65270", resourceCulture);
            }
        }

        internal static string Message65271 {
            get {
                return ResourceManager.GetString("R65271", resourceCulture);
            }
        }

        internal static string Message65272 {
            get {
                return ResourceManager.GetString("R65272", resourceCulture);
            }
        }

        internal static string Message65273 {
            get {
                return ResourceManager.GetString("R65273", resourceCulture);
            }
        }

        internal static string Message65274 {
            get {
                return ResourceManager.GetString("R65274", resourceCulture);
            }
        }

        internal static string Message65275 {
            get {
                return ResourceManager.GetString("R65275", resourceCulture);
            }
        }

        internal static string Message65276 {
            get {
                return ResourceManager.GetString("R65276", resourceCulture);
            }
        }

        internal static string Message65277 {
            get {
                return ResourceManager.GetString("R65277", resourceCulture);
            }
        }

        internal static string Message65278 {
            get {
                return ResourceManager.GetString("R65278", resourceCulture);
            }
        }

        internal static string Message65279 {
            get {
                return ResourceManager.GetString("R65279", resourceCulture);
            }
        }

        internal static string Message65280 {
            get {
                return ResourceManager.GetString("R65280", resourceCulture);
            }
        }

        internal static string Message65281 {
            get {
                return ResourceManager.GetString("R65281", resourceCulture);
            }
        }

        internal static string Message65282
        {
            get
            {
                return ResourceManager.GetString("R65282", resourceCulture);
            }
        }

        internal static string Message65283
        {
            get
            {
                return ResourceManager.GetString("R65283", resourceCulture);
            }
        }

        internal static string Message65284 {
            get {
                return ResourceManager.GetString("R65284", resourceCulture);
            }
        }

        internal static string Message65285 {
            get {
                return ResourceManager.GetString("R65285", resourceCulture);
            }
        }

        internal static string Message65286 {
            get {
                return ResourceManager.GetString("R65286", resourceCulture);
            }
        }

        internal static string Message65287 {
            get {
                return ResourceManager.GetString("R65287", resourceCulture);
            }
        }

        internal static string Message65288 {
            get {
                return ResourceManager.GetString("R65288", resourceCulture);
            }
        }

        internal static string Message65289 {
            get {
                return ResourceManager.GetString("R65289", resourceCulture);
            }
        }

        internal static string Message65290 {
            get {
                return ResourceManager.GetString("R65290", resourceCulture);
            }
        }

        internal static string Message65291 {
            get {
                return ResourceManager.GetString("R65291", resourceCulture);
            }
        }

        internal static string Message65292 {
            get {
                return ResourceManager.GetString("R65292", resourceCulture);
            }
        }

        internal static string Message65293 {
            get {
                return ResourceManager.GetString("R65293", resourceCulture);
            }
        }

        internal static string Message65294 {
            get {
                return ResourceManager.GetString("R65294", resourceCulture);
            }
        }

        internal static string Message65295 {
            get {
                return ResourceManager.GetString("R65295", resourceCulture);
            }
        }

        internal static string Message65296 {
            get {
                return ResourceManager.GetString("R65296", resourceCulture);
            }
        }

        internal static string Message65297 {
            get {
                return ResourceManager.GetString("R65297", resourceCulture);
            }
        }

        internal static string Message65298 {
            get {
                return ResourceManager.GetString("R65298", resourceCulture);
            }
        }

        internal static string Message65299 {
            get {
                return ResourceManager.GetString("R65299", resourceCulture);
            }
        }

        internal static string Message65300 {
            get {
                return ResourceManager.GetString("R65300", resourceCulture);
            }
        }

        internal static string Message65301
        {
            get
            {
                return ResourceManager.GetString("R65301", resourceCulture);
            }
        }

        internal static string Message65302
        {
            get
            {
                return ResourceManager.GetString("R65302", resourceCulture);
            }
        }

        internal static string Message65303 {
            get {
                return ResourceManager.GetString("R65303", resourceCulture);
            }
        }

        internal static string Message65304 {
            get {
                return ResourceManager.GetString("R65304", resourceCulture);
            }
        }

        internal static string Message65305 {
            get {
                return ResourceManager.GetString("R65305", resourceCulture);
            }
        }

        internal static string Message65306 {
            get {
                return ResourceManager.GetString("R65306", resourceCulture);
            }
        }

        internal static string Message65307 {
            get {
                return ResourceManager.GetString("R65307", resourceCulture);
            }
        }

        internal static string Message65308 {
            get {
                return ResourceManager.GetString("R65308", resourceCulture);
            }
        }

        internal static string Message65309 {
            get {
                return ResourceManager.GetString("R65309", resourceCulture);
            }
        }

        internal static string Message65310 {
            get {
                return ResourceManager.GetString("R65310", resourceCulture);
            }
        }

        internal static string Message65311 {
            get {
                return ResourceManager.GetString("R65311", resourceCulture);
            }
        }

        internal static string Message65312 {
            get {
                return ResourceManager.GetString("R65312", resourceCulture);
            }
        }

        internal static string Message65313 {
            get {
                return ResourceManager.GetString("R65313", resourceCulture);
            }
        }

        internal static string Message65314 {
            get {
                return ResourceManager.GetString("R65314", resourceCulture);
            }
        }

        internal static string Message65315 {
            get {
                return ResourceManager.GetString("R65315", resourceCulture);
            }
        }

        internal static string Message65316 {
            get {
                return ResourceManager.GetString("R65316", resourceCulture);
            }
        }

        internal static string Message65317 {
            get {
                return ResourceManager.GetString("R65317", resourceCulture);
            }
        }

        internal static string Message65318 {
            get {
                return ResourceManager.GetString("R65318", resourceCulture);
            }
        }

        internal static string Message65319 {
            get {
                return ResourceManager.GetString("R65319", resourceCulture);
            }
        }

        internal static string Message65320 {
            get {
                return ResourceManager.GetString("R65320", resourceCulture);
            }
        }

        internal static string Message65321 {
            get {
                return ResourceManager.GetString("R65321", resourceCulture);
            }
        }

        internal static string Message65322 {
            get {
                return ResourceManager.GetString("R65322", resourceCulture);
            }
        }

        internal static string Message65323 {
            get {
                return ResourceManager.GetString("R65323", resourceCulture);
            }
        }

        internal static string Message65324 {
            get {
                return ResourceManager.GetString("R65324", resourceCulture);
            }
        }

        internal static string Message65325 {
            get {
                return ResourceManager.GetString("R65325", resourceCulture);
            }
        }

        internal static string Message65326 {
            get {
                return ResourceManager.GetString("R65326", resourceCulture);
            }
        }

        internal static string Message65327 {
            get {
                return ResourceManager.GetString("R65327", resourceCulture);
            }
        }

        internal static string Message65328 {
            get {
                return ResourceManager.GetString("R65328", resourceCulture);
            }
        }

        internal static string Message65329 {
            get {
                return ResourceManager.GetString("R65329", resourceCulture);
            }
        }

        internal static string Message65330
        {
            get
            {
                return ResourceManager.GetString("R65330", resourceCulture);
            }
        }

        internal static string Message65331
        {
            get
            {
                return ResourceManager.GetString("R65331", resourceCulture);
            }
        }

        internal static string Message65332
        {
            get
            {
                return ResourceManager.GetString("R65332", resourceCulture);
            }
        }

        internal static string Message65333 {
            get {
                return ResourceManager.GetString("R65333", resourceCulture);
            }
        }

        internal static string Message65334 {
            get {
                return ResourceManager.GetString("R65334", resourceCulture);
            }
        }

        internal static string Message65335 {
            get {
                return ResourceManager.GetString("R65335", resourceCulture);
            }
        }

        internal static string Message65336 {
            get {
                return ResourceManager.GetString("R65336", resourceCulture);
            }
        }

        internal static string Message65337 {
            get {
                return ResourceManager.GetString("R65337", resourceCulture);
            }
        }

        internal static string Message65338 {
            get {
                return ResourceManager.GetString("R65338", resourceCulture);
            }
        }

        internal static string Message65339 {
            get {
                return ResourceManager.GetString("R65339", resourceCulture);
            }
        }

        internal static string Message65340 {
            get {
                return ResourceManager.GetString("R65340", resourceCulture);
            }
        }

        internal static string Message65341 {
            get {
                return ResourceManager.GetString("R65341", resourceCulture);
            }
        }

        internal static string Message65342 {
            get {
                return ResourceManager.GetString("R65342", resourceCulture);
            }
        }

        internal static string Message65343 {
            get {
                return ResourceManager.GetString("R65343", resourceCulture);
            }
        }

        internal static string Message65344 {
            get {
                return ResourceManager.GetString("R65344", resourceCulture);
            }
        }

        internal static string Message65345 {
            get {
                return ResourceManager.GetString("R65345", resourceCulture);
            }
        }

        internal static string Message65346 {
            get {
                return ResourceManager.GetString("R65346", resourceCulture);
            }
        }

        internal static string Message65347 {
            get {
                return ResourceManager.GetString("R65347", resourceCulture);
            }
        }

        internal static string Message65348 {
            get {
                return ResourceManager.GetString("R65348", resourceCulture);
            }
        }

        internal static string Message65349 {
            get {
                return ResourceManager.GetString("R65349", resourceCulture);
            }
        }

        internal static string Message65350 {
            get {
                return ResourceManager.GetString("R65350", resourceCulture);
            }
        }

        internal static string Message65351 {
            get {
                return ResourceManager.GetString("R65351", resourceCulture);
            }
        }

        internal static string Message65352 {
            get {
                return ResourceManager.GetString("R65352", resourceCulture);
            }
        }

        internal static string Message65353 {
            get {
                return ResourceManager.GetString("R65353", resourceCulture);
            }
        }

        internal static string Message65354 {
            get {
                return ResourceManager.GetString("R65354", resourceCulture);
            }
        }

        internal static string Message65355 {
            get {
                return ResourceManager.GetString("R65355", resourceCulture);
            }
        }

        internal static string Message65356 {
            get {
                return ResourceManager.GetString("R65356", resourceCulture);
            }
        }

        internal static string Message65357 {
            get {
                return ResourceManager.GetString("R65357", resourceCulture);
            }
        }

        internal static string Message65358 {
            get {
                return ResourceManager.GetString("R65358", resourceCulture);
            }
        }

        internal static string Message65359 {
            get {
                return ResourceManager.GetString("R65359", resourceCulture);
            }
        }

        internal static string Message65360 {
            get {
                return ResourceManager.GetString("R65360", resourceCulture);
            }
        }

        internal static string Message65361 {
            get {
                return ResourceManager.GetString("R65361", resourceCulture);
            }
        }

        internal static string Message65362 {
            get {
                return ResourceManager.GetString("R65362", resourceCulture);
            }
        }

        internal static string Message65363 {
            get {
                return ResourceManager.GetString("R65363", resourceCulture);
            }
        }

        internal static string Message65364 {
            get {
                return ResourceManager.GetString("R65364", resourceCulture);
            }
        }

        internal static string Message65365 {
            get {
                return ResourceManager.GetString("R65365", resourceCulture);
            }
        }

        internal static string Message65366 {
            get {
                return ResourceManager.GetString("R65366", resourceCulture);
            }
        }

        internal static string Message65367 {
            get {
                return ResourceManager.GetString("R65367", resourceCulture);
            }
        }

        internal static string Message65368 {
            get {
                return ResourceManager.GetString("R65368", resourceCulture);
            }
        }

        internal static string Message65369 {
            get {
                return ResourceManager.GetString("R65369", resourceCulture);
            }
        }

        internal static string Message65370 {
            get {
                return ResourceManager.GetString("R65370", resourceCulture);
            }
        }

        internal static string Message65371 {
            get {
                return ResourceManager.GetString("R65371", resourceCulture);
            }
        }

        internal static string Message65372 {
            get {
                return ResourceManager.GetString("R65372", resourceCulture);
            }
        }

        internal static string Message65373 {
            get {
                return ResourceManager.GetString("R65373", resourceCulture);
            }
        }

        internal static string Message65374 {
            get {
                return ResourceManager.GetString("R65374", resourceCulture);
            }
        }

        internal static string Message65375 {
            get {
                return ResourceManager.GetString("R65375", resourceCulture);
            }
        }

        internal static string Message65376 {
            get {
                return ResourceManager.GetString("R65376", resourceCulture);
            }
        }

        internal static string Message65377 {
            get {
                return ResourceManager.GetString("R65377", resourceCulture);
            }
        }

        internal static string Message65378 {
            get {
                return ResourceManager.GetString("R65378", resourceCulture);
            }
        }

        internal static string Message65379 {
            get {
                return ResourceManager.GetString("R65379", resourceCulture);
            }
        }

        internal static string Message65380 {
            get {
                return ResourceManager.GetString("R65380", resourceCulture);
            }
        }

        internal static string Message65381 {
            get {
                return ResourceManager.GetString("R65381", resourceCulture);
            }
        }

        internal static string Message65382 {
            get {
                return ResourceManager.GetString("R65382", resourceCulture);
            }
        }

        internal static string Message65383 {
            get {
                return ResourceManager.GetString("R65383", resourceCulture);
            }
        }

        internal static string Message65384 {
            get {
                return ResourceManager.GetString("R65384", resourceCulture);
            }
        }

        internal static string Message65385 {
            get {
                return ResourceManager.GetString("R65385", resourceCulture);
            }
        }

        internal static string Message65386 {
            get {
                return ResourceManager.GetString("R65386", resourceCulture);
            }
        }

        internal static string Message65387 {
            get {
                return ResourceManager.GetString("R65387", resourceCulture);
            }
        }

        internal static string Message65388 {
            get {
                return ResourceManager.GetString("R65388", resourceCulture);
            }
        }

        internal static string Message65389 {
            get {
                return ResourceManager.GetString("R65389", resourceCulture);
            }
        }

        internal static string Message65390 {
            get {
                return ResourceManager.GetString("R65390", resourceCulture);
            }
        }

        internal static string Message65391 {
            get {
                return ResourceManager.GetString("R65391", resourceCulture);
            }
        }

        internal static string Message65392 {
            get {
                return ResourceManager.GetString("R65392", resourceCulture);
            }
        }

        internal static string Message65393 {
            get {
                return ResourceManager.GetString("R65393", resourceCulture);
            }
        }

        internal static string Message65394 {
            get {
                return ResourceManager.GetString("R65394", resourceCulture);
            }
        }

        internal static string Message65395 {
            get {
                return ResourceManager.GetString("R65395", resourceCulture);
            }
        }

        internal static string Message65396 {
            get {
                return ResourceManager.GetString("R65396", resourceCulture);
            }
        }

        internal static string Message65397 {
            get {
                return ResourceManager.GetString("R65397", resourceCulture);
            }
        }

        internal static string Message65398 {
            get {
                return ResourceManager.GetString("R65398", resourceCulture);
            }
        }

        internal static string Message65399 {
            get {
                return ResourceManager.GetString("R65399", resourceCulture);
            }
        }

        internal static string Message65400 {
            get {
                return ResourceManager.GetString("R65400", resourceCulture);
            }
        }

        internal static string Message65401 {
            get {
                return ResourceManager.GetString("R65401", resourceCulture);
            }
        }

        internal static string Message65402 {
            get {
                return ResourceManager.GetString("R65402", resourceCulture);
            }
        }

        internal static string Message65403 {
            get {
                return ResourceManager.GetString("R65403", resourceCulture);
            }
        }

        internal static string Message65404 {
            get {
                return ResourceManager.GetString("R65404", resourceCulture);
            }
        }

        internal static string Message65405 {
            get {
                return ResourceManager.GetString("R65405", resourceCulture);
            }
        }

        internal static string Message65406 {
            get {
                return ResourceManager.GetString("R65406", resourceCulture);
            }
        }

        internal static string Message65407 {
            get {
                return ResourceManager.GetString("R65407", resourceCulture);
            }
        }

        internal static string Message65408 {
            get {
                return ResourceManager.GetString("R65408", resourceCulture);
            }
        }

        internal static string Message65409 {
            get {
                return ResourceManager.GetString("R65409", resourceCulture);
            }
        }

        internal static string Message65410 {
            get {
                return ResourceManager.GetString("R65410", resourceCulture);
            }
        }

        internal static string Message65411 {
            get {
                return ResourceManager.GetString("R65411", resourceCulture);
            }
        }

        internal static string Message65412 {
            get {
                return ResourceManager.GetString("R65412", resourceCulture);
            }
        }

        internal static string Message65413 {
            get {
                return ResourceManager.GetString("R65413", resourceCulture);
            }
        }

        internal static string Message65414 {
            get {
                return ResourceManager.GetString("R65414", resourceCulture);
            }
        }

        internal static string Message65415 {
            get {
                return ResourceManager.GetString("R65415", resourceCulture);
            }
        }

        internal static string Message65416 {
            get {
                return ResourceManager.GetString("R65416", resourceCulture);
            }
        }

        internal static string Message65417 {
            get {
                return ResourceManager.GetString("R65417", resourceCulture);
            }
        }

        internal static string Message65418 {
            get {
                return ResourceManager.GetString("R65418", resourceCulture);
            }
        }

        internal static string Message65419 {
            get {
                return ResourceManager.GetString("R65419", resourceCulture);
            }
        }

        internal static string Message65420 {
            get {
                return ResourceManager.GetString("R65420", resourceCulture);
            }
        }

        internal static string Message65421 {
            get {
                return ResourceManager.GetString("R65421", resourceCulture);
            }
        }

        internal static string Message65422 {
            get {
                return ResourceManager.GetString("R65422", resourceCulture);
            }
        }

        internal static string Message65423 {
            get {
                return ResourceManager.GetString("R65423", resourceCulture);
            }
        }

        internal static string Message65424 {
            get {
                return ResourceManager.GetString("R65424", resourceCulture);
            }
        }

        internal static string Message65425 {
            get {
                return ResourceManager.GetString("R65425", resourceCulture);
            }
        }

        internal static string Message65426 {
            get {
                return ResourceManager.GetString("R65426", resourceCulture);
            }
        }

        internal static string Message65427 {
            get {
                return ResourceManager.GetString("R65427", resourceCulture);
            }
        }

        internal static string Message65428 {
            get {
                return ResourceManager.GetString("R65428", resourceCulture);
            }
        }

        internal static string Message65429 {
            get {
                return ResourceManager.GetString("R65429", resourceCulture);
            }
        }

        internal static string Message65430 {
            get {
                return ResourceManager.GetString("R65430", resourceCulture);
            }
        }

        internal static string Message65431 {
            get {
                return ResourceManager.GetString("R65431", resourceCulture);
            }
        }

        internal static string Message65432 {
            get {
                return ResourceManager.GetString("R65432", resourceCulture);
            }
        }

        internal static string Message65433 {
            get {
                return ResourceManager.GetString("R65433", resourceCulture);
            }
        }

        internal static string Message65434 {
            get {
                return ResourceManager.GetString("R65434", resourceCulture);
            }
        }

        internal static string Message65435 {
            get {
                return ResourceManager.GetString("R65435", resourceCulture);
            }
        }

        internal static string Message65436 {
            get {
                return ResourceManager.GetString("R65436", resourceCulture);
            }
        }

        internal static string Message65437 {
            get {
                return ResourceManager.GetString("R65437", resourceCulture);
            }
        }

        internal static string Message65438 {
            get {
                return ResourceManager.GetString("R65438", resourceCulture);
            }
        }

        internal static string Message65439 {
            get {
                return ResourceManager.GetString("R65439", resourceCulture);
            }
        }

        internal static string Message65440 {
            get {
                return ResourceManager.GetString("R65440", resourceCulture);
            }
        }

        internal static string Message65441 {
            get {
                return ResourceManager.GetString("R65441", resourceCulture);
            }
        }

        internal static string Message65442 {
            get {
                return ResourceManager.GetString("R65442", resourceCulture);
            }
        }

        internal static string Message65443 {
            get {
                return ResourceManager.GetString("R65443", resourceCulture);
            }
        }

        internal static string Message65444 {
            get {
                return ResourceManager.GetString("R65444", resourceCulture);
            }
        }

        internal static string Message65445 {
            get {
                return ResourceManager.GetString("R65445", resourceCulture);
            }
        }

        internal static string Message65446 {
            get {
                return ResourceManager.GetString("R65446", resourceCulture);
            }
        }

        internal static string Message65447 {
            get {
                return ResourceManager.GetString("R65447", resourceCulture);
            }
        }

        internal static string Message65448 {
            get {
                return ResourceManager.GetString("R65448", resourceCulture);
            }
        }

        internal static string Message65449 {
            get {
                return ResourceManager.GetString("R65449", resourceCulture);
            }
        }

        internal static string Message65450 {
            get {
                return ResourceManager.GetString("R65450", resourceCulture);
            }
        }

        internal static string Message65451 {
            get {
                return ResourceManager.GetString("R65451", resourceCulture);
            }
        }

        internal static string Message65452 {
            get {
                return ResourceManager.GetString("R65452", resourceCulture);
            }
        }

        internal static string Message65453 {
            get {
                return ResourceManager.GetString("R65453", resourceCulture);
            }
        }

        internal static string Message65454 {
            get {
                return ResourceManager.GetString("R65454", resourceCulture);
            }
        }

        internal static string Message65455 {
            get {
                return ResourceManager.GetString("R65455", resourceCulture);
            }
        }

        internal static string Message65456 {
            get {
                return ResourceManager.GetString("R65456", resourceCulture);
            }
        }

        internal static string Message65457 {
            get {
                return ResourceManager.GetString("R65457", resourceCulture);
            }
        }

        internal static string Message65458 {
            get {
                return ResourceManager.GetString("R65458", resourceCulture);
            }
        }

        internal static string Message65459 {
            get {
                return ResourceManager.GetString("R65459", resourceCulture);
            }
        }

        internal static string Message65460 {
            get {
                return ResourceManager.GetString("R65460", resourceCulture);
            }
        }

        internal static string Message65461 {
            get {
                return ResourceManager.GetString("R65461", resourceCulture);
            }
        }

        internal static string Message65462 {
            get {
                return ResourceManager.GetString("R65462", resourceCulture);
            }
        }

        internal static string Message65463 {
            get {
                return ResourceManager.GetString("R65463", resourceCulture);
            }
        }

        internal static string Message65464 {
            get {
                return ResourceManager.GetString("R65464", resourceCulture);
            }
        }

        internal static string Message65465 {
            get {
                return ResourceManager.GetString("R65465", resourceCulture);
            }
        }

        internal static string Message65466 {
            get {
                return ResourceManager.GetString("R65466", resourceCulture);
            }
        }

        internal static string Message65467 {
            get {
                return ResourceManager.GetString("R65467", resourceCulture);
            }
        }

        internal static string Message65468 {
            get {
                return ResourceManager.GetString("R65468", resourceCulture);
            }
        }

        internal static string Message65469 {
            get {
                return ResourceManager.GetString("R65469", resourceCulture);
            }
        }

        internal static string Message65470 {
            get {
                return ResourceManager.GetString("R65470", resourceCulture);
            }
        }

        internal static string Message65471 {
            get {
                return ResourceManager.GetString("R65471", resourceCulture);
            }
        }

        internal static string Message65472 {
            get {
                return ResourceManager.GetString("R65472", resourceCulture);
            }
        }

        internal static string Message65473 {
            get {
                return ResourceManager.GetString("R65473", resourceCulture);
            }
        }

        internal static string Message65474 {
            get {
                return ResourceManager.GetString("R65474", resourceCulture);
            }
        }

        internal static string Message65475 {
            get {
                return ResourceManager.GetString("R65475", resourceCulture);
            }
        }

        internal static string Message65476
        {
            get
            {
                return ResourceManager.GetString("R65476", resourceCulture);
            }
        }

        internal static string Message65477
        {
            get
            {
                return ResourceManager.GetString("R65477", resourceCulture);
            }
        }

        internal static string Message65478 {
            get {
                return ResourceManager.GetString("R65478", resourceCulture);
            }
        }

        internal static string Message65479 {
            get {
                return ResourceManager.GetString("R65479", resourceCulture);
            }
        }

        internal static string Message65480 {
            get {
                return ResourceManager.GetString("R65480", resourceCulture);
            }
        }

        internal static string Message65481 {
            get {
                return ResourceManager.GetString("R65481", resourceCulture);
            }
        }

        internal static string Message65482 {
            get {
                return ResourceManager.GetString("R65482", resourceCulture);
            }
        }

        internal static string Message65483 {
            get {
                return ResourceManager.GetString("R65483", resourceCulture);
            }
        }

        internal static string Message65484 {
            get {
                return ResourceManager.GetString("R65484", resourceCulture);
            }
        }

        internal static string Message65485 {
            get {
                return ResourceManager.GetString("R65485", resourceCulture);
            }
        }

        internal static string Message65486 {
            get {
                return ResourceManager.GetString("R65486", resourceCulture);
            }
        }

        internal static string Message65487 {
            get {
                return ResourceManager.GetString("R65487", resourceCulture);
            }
        }

        internal static string Message65488 {
            get {
                return ResourceManager.GetString("R65488", resourceCulture);
            }
        }

        internal static string Message65489 {
            get {
                return ResourceManager.GetString("R65489", resourceCulture);
            }
        }

        internal static string Message65490 {
            get {
                return ResourceManager.GetString("R65490", resourceCulture);
            }
        }

        internal static string Message65491 {
            get {
                return ResourceManager.GetString("R65491", resourceCulture);
            }
        }

        internal static string Message65492 {
            get {
                return ResourceManager.GetString("R65492", resourceCulture);
            }
        }

        internal static string Message65493 {
            get {
                return ResourceManager.GetString("R65493", resourceCulture);
            }
        }

        internal static string Message65494 {
            get {
                return ResourceManager.GetString("R65494", resourceCulture);
            }
        }

        internal static string Message65495 {
            get {
                return ResourceManager.GetString("R65495", resourceCulture);
            }
        }

        internal static string Message65496 {
            get {
                return ResourceManager.GetString("R65496", resourceCulture);
            }
        }

        internal static string Message65497 {
            get {
                return ResourceManager.GetString("R65497", resourceCulture);
            }
        }

        internal static string Message65498 {
            get {
                return ResourceManager.GetString("R65498", resourceCulture);
            }
        }

        internal static string Message65499 {
            get {
                return ResourceManager.GetString("R65499", resourceCulture);
            }
        }

        internal static string Message65500 {
            get {
                return ResourceManager.GetString("R65500", resourceCulture);
            }
        }

        internal static string Message65501 {
            get {
                return ResourceManager.GetString("R65501", resourceCulture);
            }
        }

        internal static string Message65502 {
            get {
                return ResourceManager.GetString("R65502", resourceCulture);
            }
        }

        internal static string Message65503 {
            get {
                return ResourceManager.GetString("R65503", resourceCulture);
            }
        }

        internal static string Message65504 {
            get {
                return ResourceManager.GetString("R65504", resourceCulture);
            }
        }

        internal static string Message65505 {
            get {
                return ResourceManager.GetString("R65505", resourceCulture);
            }
        }

        internal static string Message65506 {
            get {
                return ResourceManager.GetString("R65506", resourceCulture);
            }
        }

        internal static string Message65507 {
            get {
                return ResourceManager.GetString("R65507", resourceCulture);
            }
        }

        internal static string Message65508 {
            get {
                return ResourceManager.GetString("R65508", resourceCulture);
            }
        }

        internal static string Message65509 {
            get {
                return ResourceManager.GetString("R65509", resourceCulture);
            }
        }

        internal static string Message65510 {
            get {
                return ResourceManager.GetString("R65510", resourceCulture);
            }
        }

        internal static string Message65511 {
            get {
                return ResourceManager.GetString("R65511", resourceCulture);
            }
        }

        internal static string Message65512 {
            get {
                return ResourceManager.GetString("R65512", resourceCulture);
            }
        }

        internal static string Message65513 {
            get {
                return ResourceManager.GetString("R65513", resourceCulture);
            }
        }

        internal static string Message65514 {
            get {
                return ResourceManager.GetString("R65514", resourceCulture);
            }
        }

        internal static string Message65515 {
            get {
                return ResourceManager.GetString("R65515", resourceCulture);
            }
        }

        internal static string Message65516 {
            get {
                return ResourceManager.GetString("R65516", resourceCulture);
            }
        }

        internal static string Message65517 {
            get {
                return ResourceManager.GetString("R65517", resourceCulture);
            }
        }

        internal static string Message65518 {
            get {
                return ResourceManager.GetString("R65518", resourceCulture);
            }
        }

        internal static string Message65519 {
            get {
                return ResourceManager.GetString("R65519", resourceCulture);
            }
        }

        internal static string Message65520 {
            get {
                return ResourceManager.GetString("R65520", resourceCulture);
            }
        }

        internal static string Message65521 {
            get {
                return ResourceManager.GetString("R65521", resourceCulture);
            }
        }

        internal static string Message65522 {
            get {
                return ResourceManager.GetString("R65522", resourceCulture);
            }
        }

        internal static string Message65523 {
            get {
                return ResourceManager.GetString("R65523", resourceCulture);
            }
        }

        internal static string Message65524 {
            get {
                return ResourceManager.GetString("R65524", resourceCulture);
            }
        }

        internal static string Message65525 {
            get {
                return ResourceManager.GetString("R65525", resourceCulture);
            }
        }

        internal static string Message65526 {
            get {
                return ResourceManager.GetString("R65526", resourceCulture);
            }
        }

        internal static string Message65527 {
            get {
                return ResourceManager.GetString("R65527", resourceCulture);
            }
        }

        internal static string Message65528 {
            get {
                return ResourceManager.GetString("R65528", resourceCulture);
            }
        }

        internal static string Message65529 {
            get {
                return ResourceManager.GetString("R65529", resourceCulture);
            }
        }

        internal static string Message65530 {
            get {
                return ResourceManager.GetString("R65530", resourceCulture);
            }
        }

        internal static string Message65531 {
            get {
                return ResourceManager.GetString("R65531", resourceCulture);
            }
        }

        internal static string Message65532 {
            get {
                return ResourceManager.GetString("R65532", resourceCulture);
            }
        }

        internal static string Message65533 {
            get {
                return ResourceManager.GetString("R65533", resourceCulture);
            }
        }

        internal static string Message65534 {
            get {
                return ResourceManager.GetString("R65534", resourceCulture);
            }
        }

        internal static string Message65535 {
            get {
                return ResourceManager.GetString("R65535", resourceCulture);
            }
        }

        internal static string Message65536 {
            get {
                return ResourceManager.GetString("R65536", resourceCulture);
            }
        }

        internal static string Message65537 {
            get {
                return ResourceManager.GetString("R65537", resourceCulture);
            }
        }

        internal static string Message65538 {
            get {
                return ResourceManager.GetString("R65538", resourceCulture);
            }
        }

        internal static string Message65539 {
            get {
                return ResourceManager.GetString("R65539", resourceCulture);
            }
        }

        internal static string Message65540 {
            get {
                return ResourceManager.GetString("R65540", resourceCulture);
            }
        }

        internal static string Message65541 {
            get {
                return ResourceManager.GetString("R65541", resourceCulture);
            }
        }

        internal static string Message65542 {
            get {
                return ResourceManager.GetString("R65542", resourceCulture);
            }
        }

        internal static string Message65543 {
            get {
                return ResourceManager.GetString("R65543", resourceCulture);
            }
        }

        internal static string Message65544 {
            get {
                return ResourceManager.GetString("R65544", resourceCulture);
            }
        }

        internal static string Message65545 {
            get {
                return ResourceManager.GetString("R65545", resourceCulture);
            }
        }

        internal static string Message65546 {
            get {
                return ResourceManager.GetString("R65546", resourceCulture);
            }
        }

        internal static string Message65547 {
            get {
                return ResourceManager.GetString("R65547", resourceCulture);
            }
        }

        internal static string Message65548 {
            get {
                return ResourceManager.GetString("R65548", resourceCulture);
            }
        }

        internal static string Message65549 {
            get {
                return ResourceManager.GetString("R65549", resourceCulture);
            }
        }

        internal static string Message65550 {
            get {
                return ResourceManager.GetString("R65550", resourceCulture);
            }
        }

        internal static string Message65551 {
            get {
                return ResourceManager.GetString("R65551", resourceCulture);
            }
        }

        internal static string Message65552 {
            get {
                return ResourceManager.GetString("R65552", resourceCulture);
            }
        }

        internal static string Message65553 {
            get {
                return ResourceManager.GetString("R65553", resourceCulture);
            }
        }

        internal static string Message65554 {
            get {
                return ResourceManager.GetString("R65554", resourceCulture);
            }
        }

        internal static string Message65555 {
            get {
                return ResourceManager.GetString("R65555", resourceCulture);
            }
        }

        internal static string Message65556 {
            get {
                return ResourceManager.GetString("R65556", resourceCulture);
            }
        }

        internal static string Message65557 {
            get {
                return ResourceManager.GetString("R65557", resourceCulture);
            }
        }

        internal static string Message65558 {
            get {
                return ResourceManager.GetString("R65558", resourceCulture);
            }
        }

        internal static string Message65559 {
            get {
                return ResourceManager.GetString("R65559", resourceCulture);
            }
        }

        internal static string Message65560 {
            get {
                return ResourceManager.GetString("R65560", resourceCulture);
            }
        }

        internal static string Message65561 {
            get {
                return ResourceManager.GetString("R65561", resourceCulture);
            }
        }

        internal static string Message65562 {
            get {
                return ResourceManager.GetString("R65562", resourceCulture);
            }
        }

        internal static string Message65563 {
            get {
                return ResourceManager.GetString("R65563", resourceCulture);
            }
        }

        internal static string Message65564 {
            get {
                return ResourceManager.GetString("R65564", resourceCulture);
            }
        }

        internal static string Message65565 {
            get {
                return ResourceManager.GetString("R65565", resourceCulture);
            }
        }

        internal static string Message65566 {
            get {
                return ResourceManager.GetString("R65566", resourceCulture);
            }
        }

        internal static string Message65567 {
            get {
                return ResourceManager.GetString("R65567", resourceCulture);
            }
        }

        internal static string Message65568 {
            get {
                return ResourceManager.GetString("R65568", resourceCulture);
            }
        }

        internal static string Message65569 {
            get {
                return ResourceManager.GetString("R65569", resourceCulture);
            }
        }

        internal static string Message65570 {
            get {
                return ResourceManager.GetString("R65570", resourceCulture);
            }
        }

        internal static string Message65571 {
            get {
                return ResourceManager.GetString("R65571", resourceCulture);
            }
        }

        internal static string Message65572 {
            get {
                return ResourceManager.GetString("R65572", resourceCulture);
            }
        }

        internal static string Message65573 {
            get {
                return ResourceManager.GetString("R65573", resourceCulture);
            }
        }

        internal static string Message65574 {
            get {
                return ResourceManager.GetString("R65574", resourceCulture);
            }
        }

        internal static string Message65575 {
            get {
                return ResourceManager.GetString("R65575", resourceCulture);
            }
        }

        internal static string Message65576 {
            get {
                return ResourceManager.GetString("R65576", resourceCulture);
            }
        }

        internal static string Message65577 {
            get {
                return ResourceManager.GetString("R65577", resourceCulture);
            }
        }

        internal static string Message65578 {
            get {
                return ResourceManager.GetString("R65578", resourceCulture);
            }
        }

        internal static string Message65579 {
            get {
                return ResourceManager.GetString("R65579", resourceCulture);
            }
        }

        internal static string Message65580 {
            get {
                return ResourceManager.GetString("R65580", resourceCulture);
            }
        }

        internal static string Message65581 {
            get {
                return ResourceManager.GetString("R65581", resourceCulture);
            }
        }

        internal static string Message65582 {
            get {
                return ResourceManager.GetString("R65582", resourceCulture);
            }
        }

        internal static string Message65583 {
            get {
                return ResourceManager.GetString("R65583", resourceCulture);
            }
        }

        internal static string Message65584 {
            get {
                return ResourceManager.GetString("R65584", resourceCulture);
            }
        }

        internal static string Message65585 {
            get {
                return ResourceManager.GetString("R65585", resourceCulture);
            }
        }

        internal static string Message65586 {
            get {
                return ResourceManager.GetString("R65586", resourceCulture);
            }
        }

        internal static string Message65587 {
            get {
                return ResourceManager.GetString("R65587", resourceCulture);
            }
        }

        internal static string Message65588 {
            get {
                return ResourceManager.GetString("R65588", resourceCulture);
            }
        }

        internal static string Message65589 {
            get {
                return ResourceManager.GetString("R65589", resourceCulture);
            }
        }

        internal static string Message65590 {
            get {
                return ResourceManager.GetString("R65590", resourceCulture);
            }
        }

        internal static string Message65591 {
            get {
                return ResourceManager.GetString("R65591", resourceCulture);
            }
        }

        internal static string Message65592 {
            get {
                return ResourceManager.GetString("R65592", resourceCulture);
            }
        }

        internal static string Message65593 {
            get {
                return ResourceManager.GetString("R65593", resourceCulture);
            }
        }

        internal static string Message65594 {
            get {
                return ResourceManager.GetString("R65594", resourceCulture);
            }
        }

        internal static string Message65595 {
            get {
                return ResourceManager.GetString("R65595", resourceCulture);
            }
        }

        internal static string Message65596 {
            get {
                return ResourceManager.GetString("R65596", resourceCulture);
            }
        }

        internal static string Message65597 {
            get {
                return ResourceManager.GetString("R65597", resourceCulture);
            }
        }

        internal static string Message65598 {
            get {
                return ResourceManager.GetString("R65598", resourceCulture);
            }
        }

        internal static string Message65599 {
            get {
                return ResourceManager.GetString("R65599", resourceCulture);
            }
        }

        internal static string Message65600 {
            get {
                return ResourceManager.GetString("R65600", resourceCulture);
            }
        }

        internal static string Message65601 {
            get {
                return ResourceManager.GetString("R65601", resourceCulture);
            }
        }

        internal static string Message65602 {
            get {
                return ResourceManager.GetString("R65602", resourceCulture);
            }
        }

        internal static string Message65603 {
            get {
                return ResourceManager.GetString("R65603", resourceCulture);
            }
        }

        internal static string Message65604 {
            get {
                return ResourceManager.GetString("R65604", resourceCulture);
            }
        }

        internal static string Message65605 {
            get {
                return ResourceManager.GetString("R65605", resourceCulture);
            }
        }

        internal static string Message65606 {
            get {
                return ResourceManager.GetString("R65606", resourceCulture);
            }
        }

        internal static string Message65607 {
            get {
                return ResourceManager.GetString("R65607", resourceCulture);
            }
        }

        internal static string Message65608 {
            get {
                return ResourceManager.GetString("R65608", resourceCulture);
            }
        }

        internal static string Message65609 {
            get {
                return ResourceManager.GetString("R65609", resourceCulture);
            }
        }

        internal static string Message65610 {
            get {
                return ResourceManager.GetString("R65610", resourceCulture);
            }
        }

        internal static string Message65611 {
            get {
                return ResourceManager.GetString("R65611", resourceCulture);
            }
        }

        internal static string Message65612 {
            get {
                return ResourceManager.GetString("R65612", resourceCulture);
            }
        }

        internal static string Message65613 {
            get {
                return ResourceManager.GetString("R65613", resourceCulture);
            }
        }

        internal static string Message65614 {
            get {
                return ResourceManager.GetString("R65614", resourceCulture);
            }
        }

        internal static string Message65615 {
            get {
                return ResourceManager.GetString("R65615", resourceCulture);
            }
        }

        internal static string Message65616 {
            get {
                return ResourceManager.GetString("R65616", resourceCulture);
            }
        }

        internal static string Message65617 {
            get {
                return ResourceManager.GetString("R65617", resourceCulture);
            }
        }

        internal static string Message65618 {
            get {
                return ResourceManager.GetString("R65618", resourceCulture);
            }
        }

        internal static string Message65619 {
            get {
                return ResourceManager.GetString("R65619", resourceCulture);
            }
        }

        internal static string Message65620 {
            get {
                return ResourceManager.GetString("R65620", resourceCulture);
            }
        }

        internal static string Message65621 {
            get {
                return ResourceManager.GetString("R65621", resourceCulture);
            }
        }

        internal static string Message65622 {
            get {
                return ResourceManager.GetString("R65622", resourceCulture);
            }
        }

        internal static string Message65623 {
            get {
                return ResourceManager.GetString("R65623", resourceCulture);
            }
        }

        internal static string Message65624 {
            get {
                return ResourceManager.GetString("R65624", resourceCulture);
            }
        }

        internal static string Message65625 {
            get {
                return ResourceManager.GetString("R65625", resourceCulture);
            }
        }

        internal static string Message65626 {
            get {
                return ResourceManager.GetString("R65626", resourceCulture);
            }
        }

        internal static string Message65627 {
            get {
                return ResourceManager.GetString("R65627", resourceCulture);
            }
        }

        internal static string Message65628 {
            get {
                return ResourceManager.GetString("R65628", resourceCulture);
            }
        }

        internal static string Message65629 {
            get {
                return ResourceManager.GetString("R65629", resourceCulture);
            }
        }

        internal static string Message65630 {
            get {
                return ResourceManager.GetString("R65630", resourceCulture);
            }
        }

        internal static string Message65631 {
            get {
                return ResourceManager.GetString("R65631", resourceCulture);
            }
        }

        internal static string Message65632 {
            get {
                return ResourceManager.GetString("R65632", resourceCulture);
            }
        }

        internal static string Message65633 {
            get {
                return ResourceManager.GetString("R65633", resourceCulture);
            }
        }

        internal static string Message65634 {
            get {
                return ResourceManager.GetString("R65634", resourceCulture);
            }
        }

        internal static string Message65635 {
            get {
                return ResourceManager.GetString("R65635", resourceCulture);
            }
        }

        internal static string Message65636 {
            get {
                return ResourceManager.GetString("R65636", resourceCulture);
            }
        }

        internal static string Message65637 {
            get {
                return ResourceManager.GetString("R65637", resourceCulture);
            }
        }

        internal static string Message65638 {
            get {
                return ResourceManager.GetString("R65638", resourceCulture);
            }
        }

        internal static string Message65639 {
            get {
                return ResourceManager.GetString("R65639", resourceCulture);
            }
        }

        internal static string Message65640 {
            get {
                return ResourceManager.GetString("R65640", resourceCulture);
            }
        }

        internal static string Message65641 {
            get {
                return ResourceManager.GetString("R65641", resourceCulture);
            }
        }

        internal static string Message65642 {
            get {
                return ResourceManager.GetString("R65642", resourceCulture);
            }
        }

        internal static string Message65643 {
            get {
                return ResourceManager.GetString("R65643", resourceCulture);
            }
        }

        internal static string Message65644 {
            get {
                return ResourceManager.GetString("R65644", resourceCulture);
            }
        }

        internal static string Message65645 {
            get {
                return ResourceManager.GetString("R65645", resourceCulture);
            }
        }

        internal static string Message65646 {
            get {
                return ResourceManager.GetString("R65646", resourceCulture);
            }
        }

        internal static string Message65647 {
            get {
                return ResourceManager.GetString("R65647", resourceCulture);
            }
        }

        internal static string Message65648 {
            get {
                return ResourceManager.GetString("R65648", resourceCulture);
            }
        }

        internal static string Message65649 {
            get {
                return ResourceManager.GetString("R65649", resourceCulture);
            }
        }

        internal static string Message65650 {
            get {
                return ResourceManager.GetString("R65650", resourceCulture);
            }
        }

        internal static string Message65651 {
            get {
                return ResourceManager.GetString("R65651", resourceCulture);
            }
        }

        internal static string Message65652 {
            get {
                return ResourceManager.GetString("R65652", resourceCulture);
            }
        }

        internal static string Message65653 {
            get {
                return ResourceManager.GetString("R65653", resourceCulture);
            }
        }

        internal static string Message65654 {
            get {
                return ResourceManager.GetString("R65654", resourceCulture);
            }
        }

        internal static string Message65655 {
            get {
                return ResourceManager.GetString("R65655", resourceCulture);
            }
        }

        internal static string Message65656 {
            get {
                return ResourceManager.GetString("R65656", resourceCulture);
            }
        }

        internal static string Message65657 {
            get {
                return ResourceManager.GetString("R65657", resourceCulture);
            }
        }

        internal static string Message65658 {
            get {
                return ResourceManager.GetString("R65658", resourceCulture);
            }
        }

        internal static string Message65659 {
            get {
                return ResourceManager.GetString("R65659", resourceCulture);
            }
        }

        internal static string Message65660 {
            get {
                return ResourceManager.GetString("R65660", resourceCulture);
            }
        }

        internal static string Message65661 {
            get {
                return ResourceManager.GetString("R65661", resourceCulture);
            }
        }

        internal static string Message65662 {
            get {
                return ResourceManager.GetString("R65662", resourceCulture);
            }
        }

        internal static string Message65663 {
            get {
                return ResourceManager.GetString("R65663", resourceCulture);
            }
        }

        internal static string Message65664 {
            get {
                return ResourceManager.GetString("R65664", resourceCulture);
            }
        }

        internal static string Message65665 {
            get {
                return ResourceManager.GetString("R65665", resourceCulture);
            }
        }

        internal static string Message65666 {
            get {
                return ResourceManager.GetString("R65666", resourceCulture);
            }
        }

        internal static string Message65667 {
            get {
                return ResourceManager.GetString("R65667", resourceCulture);
            }
        }

        internal static string Message65668 {
            get {
                return ResourceManager.GetString("R65668", resourceCulture);
            }
        }

        internal static string Message65669 {
            get {
                return ResourceManager.GetString("R65669", resourceCulture);
            }
        }

        internal static string Message65670 {
            get {
                return ResourceManager.GetString("R65670", resourceCulture);
            }
        }

        internal static string Message65671 {
            get {
                return ResourceManager.GetString("R65671", resourceCulture);
            }
        }

        internal static string Message65672 {
            get {
                return ResourceManager.GetString("R65672", resourceCulture);
            }
        }

        internal static string Message65673 {
            get {
                return ResourceManager.GetString("R65673", resourceCulture);
            }
        }

        internal static string Message65674 {
            get {
                return ResourceManager.GetString("R65674", resourceCulture);
            }
        }

        internal static string Message65675 {
            get {
                return ResourceManager.GetString("R65675", resourceCulture);
            }
        }

        internal static string Message65676 {
            get {
                return ResourceManager.GetString("R65676", resourceCulture);
            }
        }

        internal static string Message65677 {
            get {
                return ResourceManager.GetString("R65677", resourceCulture);
            }
        }

        internal static string Message65678 {
            get {
                return ResourceManager.GetString("R65678", resourceCulture);
            }
        }

        internal static string Message65679 {
            get {
                return ResourceManager.GetString("R65679", resourceCulture);
            }
        }

        internal static string Message65680 {
            get {
                return ResourceManager.GetString("R65680", resourceCulture);
            }
        }

        internal static string Message65681 {
            get {
                return ResourceManager.GetString("R65681", resourceCulture);
            }
        }

        internal static string Message65682 {
            get {
                return ResourceManager.GetString("R65682", resourceCulture);
            }
        }

        internal static string Message65683 {
            get {
                return ResourceManager.GetString("R65683", resourceCulture);
            }
        }

        internal static string Message65684 {
            get {
                return ResourceManager.GetString("R65684", resourceCulture);
            }
        }

        internal static string Message65685 {
            get {
                return ResourceManager.GetString("R65685", resourceCulture);
            }
        }

        internal static string Message65686 {
            get {
                return ResourceManager.GetString("R65686", resourceCulture);
            }
        }

        internal static string Message65687 {
            get {
                return ResourceManager.GetString("R65687", resourceCulture);
            }
        }

        internal static string Message65688 {
            get {
                return ResourceManager.GetString("R65688", resourceCulture);
            }
        }

        internal static string Message65689 {
            get {
                return ResourceManager.GetString("R65689", resourceCulture);
            }
        }

        internal static string Message65690 {
            get {
                return ResourceManager.GetString("R65690", resourceCulture);
            }
        }

        internal static string Message65691 {
            get {
                return ResourceManager.GetString("R65691", resourceCulture);
            }
        }

        internal static string Message65692 {
            get {
                return ResourceManager.GetString("R65692", resourceCulture);
            }
        }

        internal static string Message65693 {
            get {
                return ResourceManager.GetString("R65693", resourceCulture);
            }
        }

        internal static string Message65694 {
            get {
                return ResourceManager.GetString("R65694", resourceCulture);
            }
        }

        internal static string Message65695 {
            get {
                return ResourceManager.GetString("R65695", resourceCulture);
            }
        }

        internal static string Message65696 {
            get {
                return ResourceManager.GetString("R65696", resourceCulture);
            }
        }

        internal static string Message65697 {
            get {
                return ResourceManager.GetString("R65697", resourceCulture);
            }
        }

        internal static string Message65698 {
            get {
                return ResourceManager.GetString("R65698", resourceCulture);
            }
        }

        internal static string Message65699 {
            get {
                return ResourceManager.GetString("R65699", resourceCulture);
            }
        }

        internal static string Message65700 {
            get {
                return ResourceManager.GetString("R65700", resourceCulture);
            }
        }

        internal static string Message65701 {
            get {
                return ResourceManager.GetString("R65701", resourceCulture);
            }
        }

        internal static string Message65702 {
            get {
                return ResourceManager.GetString("R65702", resourceCulture);
            }
        }

        internal static string Message65703 {
            get {
                return ResourceManager.GetString("R65703", resourceCulture);
            }
        }

        internal static string Message65704 {
            get {
                return ResourceManager.GetString("R65704", resourceCulture);
            }
        }

        internal static string Message65705 {
            get {
                return ResourceManager.GetString("R65705", resourceCulture);
            }
        }

        internal static string Message65706 {
            get {
                return ResourceManager.GetString("R65706", resourceCulture);
            }
        }

        internal static string Message65707 {
            get {
                return ResourceManager.GetString("R65707", resourceCulture);
            }
        }

        internal static string Message65708 {
            get {
                return ResourceManager.GetString("R65708", resourceCulture);
            }
        }

        internal static string Message65709 {
            get {
                return ResourceManager.GetString("R65709", resourceCulture);
            }
        }

        internal static string Message65710 {
            get {
                return ResourceManager.GetString("R65710", resourceCulture);
            }
        }

        internal static string Message65711 {
            get {
                return ResourceManager.GetString("R65711", resourceCulture);
            }
        }

        internal static string Message65712 {
            get {
                return ResourceManager.GetString("R65712", resourceCulture);
            }
        }

        internal static string Message65713 {
            get {
                return ResourceManager.GetString("R65713", resourceCulture);
            }
        }

        internal static string Message65714 {
            get {
                return ResourceManager.GetString("R65714", resourceCulture);
            }
        }

        internal static string Message65715 {
            get {
                return ResourceManager.GetString("R65715", resourceCulture);
            }
        }

        internal static string Message65716 {
            get {
                return ResourceManager.GetString("R65716", resourceCulture);
            }
        }

        internal static string Message65717 {
            get {
                return ResourceManager.GetString("R65717", resourceCulture);
            }
        }

        internal static string Message65718 {
            get {
                return ResourceManager.GetString("R65718", resourceCulture);
            }
        }

        internal static string Message65719 {
            get {
                return ResourceManager.GetString("R65719", resourceCulture);
            }
        }

        internal static string Message65720 {
            get {
                return ResourceManager.GetString("R65720", resourceCulture);
            }
        }
    }
}
