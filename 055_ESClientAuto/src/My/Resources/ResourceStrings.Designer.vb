Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class ResourceStrings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ESClient11.res", GetType(ResourceStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property R1() As String
            Get
                Return ResourceManager.GetString("R1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R10() As String
            Get
                Return ResourceManager.GetString("R10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1000() As String
            Get
                Return ResourceManager.GetString("R1000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R11() As String
            Get
                Return ResourceManager.GetString("R11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R12() As String
            Get
                Return ResourceManager.GetString("R12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R13() As String
            Get
                Return ResourceManager.GetString("R13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1300() As String
            Get
                Return ResourceManager.GetString("R1300", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1302() As String
            Get
                Return ResourceManager.GetString("R1302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1303() As String
            Get
                Return ResourceManager.GetString("R1303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1304() As String
            Get
                Return ResourceManager.GetString("R1304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1305() As String
            Get
                Return ResourceManager.GetString("R1305", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1306() As String
            Get
                Return ResourceManager.GetString("R1306", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1307() As String
            Get
                Return ResourceManager.GetString("R1307", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1308() As String
            Get
                Return ResourceManager.GetString("R1308", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1309() As String
            Get
                Return ResourceManager.GetString("R1309", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1310() As String
            Get
                Return ResourceManager.GetString("R1310", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1311() As String
            Get
                Return ResourceManager.GetString("R1311", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1312() As String
            Get
                Return ResourceManager.GetString("R1312", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1313() As String
            Get
                Return ResourceManager.GetString("R1313", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1314() As String
            Get
                Return ResourceManager.GetString("R1314", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1315() As String
            Get
                Return ResourceManager.GetString("R1315", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1316() As String
            Get
                Return ResourceManager.GetString("R1316", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1317() As String
            Get
                Return ResourceManager.GetString("R1317", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1318() As String
            Get
                Return ResourceManager.GetString("R1318", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1319() As String
            Get
                Return ResourceManager.GetString("R1319", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1320() As String
            Get
                Return ResourceManager.GetString("R1320", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1321() As String
            Get
                Return ResourceManager.GetString("R1321", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1322() As String
            Get
                Return ResourceManager.GetString("R1322", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1323() As String
            Get
                Return ResourceManager.GetString("R1323", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1324() As String
            Get
                Return ResourceManager.GetString("R1324", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1325() As String
            Get
                Return ResourceManager.GetString("R1325", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1326() As String
            Get
                Return ResourceManager.GetString("R1326", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1327() As String
            Get
                Return ResourceManager.GetString("R1327", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1328() As String
            Get
                Return ResourceManager.GetString("R1328", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1329() As String
            Get
                Return ResourceManager.GetString("R1329", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1330() As String
            Get
                Return ResourceManager.GetString("R1330", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1331() As String
            Get
                Return ResourceManager.GetString("R1331", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1332() As String
            Get
                Return ResourceManager.GetString("R1332", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1333() As String
            Get
                Return ResourceManager.GetString("R1333", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1334() As String
            Get
                Return ResourceManager.GetString("R1334", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1335() As String
            Get
                Return ResourceManager.GetString("R1335", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1336() As String
            Get
                Return ResourceManager.GetString("R1336", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1337() As String
            Get
                Return ResourceManager.GetString("R1337", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1338() As String
            Get
                Return ResourceManager.GetString("R1338", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1339() As String
            Get
                Return ResourceManager.GetString("R1339", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1340() As String
            Get
                Return ResourceManager.GetString("R1340", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1341() As String
            Get
                Return ResourceManager.GetString("R1341", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1342() As String
            Get
                Return ResourceManager.GetString("R1342", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1343() As String
            Get
                Return ResourceManager.GetString("R1343", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1344() As String
            Get
                Return ResourceManager.GetString("R1344", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1345() As String
            Get
                Return ResourceManager.GetString("R1345", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1346() As String
            Get
                Return ResourceManager.GetString("R1346", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1347() As String
            Get
                Return ResourceManager.GetString("R1347", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1348() As String
            Get
                Return ResourceManager.GetString("R1348", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1349() As String
            Get
                Return ResourceManager.GetString("R1349", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1350() As String
            Get
                Return ResourceManager.GetString("R1350", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1351() As String
            Get
                Return ResourceManager.GetString("R1351", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1352() As String
            Get
                Return ResourceManager.GetString("R1352", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1353() As String
            Get
                Return ResourceManager.GetString("R1353", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1354() As String
            Get
                Return ResourceManager.GetString("R1354", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1355() As String
            Get
                Return ResourceManager.GetString("R1355", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1356() As String
            Get
                Return ResourceManager.GetString("R1356", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1357() As String
            Get
                Return ResourceManager.GetString("R1357", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1358() As String
            Get
                Return ResourceManager.GetString("R1358", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1359() As String
            Get
                Return ResourceManager.GetString("R1359", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1360() As String
            Get
                Return ResourceManager.GetString("R1360", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1361() As String
            Get
                Return ResourceManager.GetString("R1361", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1362() As String
            Get
                Return ResourceManager.GetString("R1362", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1363() As String
            Get
                Return ResourceManager.GetString("R1363", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1364() As String
            Get
                Return ResourceManager.GetString("R1364", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1365() As String
            Get
                Return ResourceManager.GetString("R1365", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1366() As String
            Get
                Return ResourceManager.GetString("R1366", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1367() As String
            Get
                Return ResourceManager.GetString("R1367", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1368() As String
            Get
                Return ResourceManager.GetString("R1368", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1369() As String
            Get
                Return ResourceManager.GetString("R1369", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1370() As String
            Get
                Return ResourceManager.GetString("R1370", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1371() As String
            Get
                Return ResourceManager.GetString("R1371", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1372() As String
            Get
                Return ResourceManager.GetString("R1372", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1373() As String
            Get
                Return ResourceManager.GetString("R1373", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1374() As String
            Get
                Return ResourceManager.GetString("R1374", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1375() As String
            Get
                Return ResourceManager.GetString("R1375", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1376() As String
            Get
                Return ResourceManager.GetString("R1376", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R1377() As String
            Get
                Return ResourceManager.GetString("R1377", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R14() As String
            Get
                Return ResourceManager.GetString("R14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R15() As String
            Get
                Return ResourceManager.GetString("R15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R16() As String
            Get
                Return ResourceManager.GetString("R16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R17() As String
            Get
                Return ResourceManager.GetString("R17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R18() As String
            Get
                Return ResourceManager.GetString("R18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2() As String
            Get
                Return ResourceManager.GetString("R2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20() As String
            Get
                Return ResourceManager.GetString("R20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20401() As String
            Get
                Return ResourceManager.GetString("R20401", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20402() As String
            Get
                Return ResourceManager.GetString("R20402", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20403() As String
            Get
                Return ResourceManager.GetString("R20403", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20404() As String
            Get
                Return ResourceManager.GetString("R20404", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20405() As String
            Get
                Return ResourceManager.GetString("R20405", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20406() As String
            Get
                Return ResourceManager.GetString("R20406", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20407() As String
            Get
                Return ResourceManager.GetString("R20407", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20408() As String
            Get
                Return ResourceManager.GetString("R20408", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20409() As String
            Get
                Return ResourceManager.GetString("R20409", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20501() As String
            Get
                Return ResourceManager.GetString("R20501", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20502() As String
            Get
                Return ResourceManager.GetString("R20502", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20503() As String
            Get
                Return ResourceManager.GetString("R20503", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20504() As String
            Get
                Return ResourceManager.GetString("R20504", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20505() As String
            Get
                Return ResourceManager.GetString("R20505", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20506() As String
            Get
                Return ResourceManager.GetString("R20506", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20507() As String
            Get
                Return ResourceManager.GetString("R20507", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20508() As String
            Get
                Return ResourceManager.GetString("R20508", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20509() As String
            Get
                Return ResourceManager.GetString("R20509", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20510() As String
            Get
                Return ResourceManager.GetString("R20510", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R20511() As String
            Get
                Return ResourceManager.GetString("R20511", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21() As String
            Get
                Return ResourceManager.GetString("R21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2101() As String
            Get
                Return ResourceManager.GetString("R2101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2102() As String
            Get
                Return ResourceManager.GetString("R2102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2103() As String
            Get
                Return ResourceManager.GetString("R2103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2104() As String
            Get
                Return ResourceManager.GetString("R2104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2105() As String
            Get
                Return ResourceManager.GetString("R2105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2106() As String
            Get
                Return ResourceManager.GetString("R2106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2107() As String
            Get
                Return ResourceManager.GetString("R2107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2108() As String
            Get
                Return ResourceManager.GetString("R2108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2109() As String
            Get
                Return ResourceManager.GetString("R2109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2110() As String
            Get
                Return ResourceManager.GetString("R2110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21100() As String
            Get
                Return ResourceManager.GetString("R21100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21101() As String
            Get
                Return ResourceManager.GetString("R21101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21102() As String
            Get
                Return ResourceManager.GetString("R21102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21103() As String
            Get
                Return ResourceManager.GetString("R21103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21104() As String
            Get
                Return ResourceManager.GetString("R21104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21105() As String
            Get
                Return ResourceManager.GetString("R21105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21106() As String
            Get
                Return ResourceManager.GetString("R21106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21107() As String
            Get
                Return ResourceManager.GetString("R21107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21108() As String
            Get
                Return ResourceManager.GetString("R21108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2111() As String
            Get
                Return ResourceManager.GetString("R2111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21113() As String
            Get
                Return ResourceManager.GetString("R21113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21114() As String
            Get
                Return ResourceManager.GetString("R21114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21115() As String
            Get
                Return ResourceManager.GetString("R21115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21116() As String
            Get
                Return ResourceManager.GetString("R21116", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21117() As String
            Get
                Return ResourceManager.GetString("R21117", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21118() As String
            Get
                Return ResourceManager.GetString("R21118", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21119() As String
            Get
                Return ResourceManager.GetString("R21119", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2112() As String
            Get
                Return ResourceManager.GetString("R2112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2113() As String
            Get
                Return ResourceManager.GetString("R2113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2114() As String
            Get
                Return ResourceManager.GetString("R2114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2115() As String
            Get
                Return ResourceManager.GetString("R2115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2116() As String
            Get
                Return ResourceManager.GetString("R2116", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2117() As String
            Get
                Return ResourceManager.GetString("R2117", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2118() As String
            Get
                Return ResourceManager.GetString("R2118", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2119() As String
            Get
                Return ResourceManager.GetString("R2119", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2120() As String
            Get
                Return ResourceManager.GetString("R2120", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2121() As String
            Get
                Return ResourceManager.GetString("R2121", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2122() As String
            Get
                Return ResourceManager.GetString("R2122", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2123() As String
            Get
                Return ResourceManager.GetString("R2123", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2124() As String
            Get
                Return ResourceManager.GetString("R2124", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2125() As String
            Get
                Return ResourceManager.GetString("R2125", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2126() As String
            Get
                Return ResourceManager.GetString("R2126", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2127() As String
            Get
                Return ResourceManager.GetString("R2127", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2128() As String
            Get
                Return ResourceManager.GetString("R2128", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2129() As String
            Get
                Return ResourceManager.GetString("R2129", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2130() As String
            Get
                Return ResourceManager.GetString("R2130", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21300() As String
            Get
                Return ResourceManager.GetString("R21300", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21301() As String
            Get
                Return ResourceManager.GetString("R21301", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21302() As String
            Get
                Return ResourceManager.GetString("R21302", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21303() As String
            Get
                Return ResourceManager.GetString("R21303", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21304() As String
            Get
                Return ResourceManager.GetString("R21304", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21305() As String
            Get
                Return ResourceManager.GetString("R21305", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R2131() As String
            Get
                Return ResourceManager.GetString("R2131", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21400() As String
            Get
                Return ResourceManager.GetString("R21400", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21401() As String
            Get
                Return ResourceManager.GetString("R21401", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21402() As String
            Get
                Return ResourceManager.GetString("R21402", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21403() As String
            Get
                Return ResourceManager.GetString("R21403", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21404() As String
            Get
                Return ResourceManager.GetString("R21404", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21405() As String
            Get
                Return ResourceManager.GetString("R21405", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21406() As String
            Get
                Return ResourceManager.GetString("R21406", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21407() As String
            Get
                Return ResourceManager.GetString("R21407", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21410() As String
            Get
                Return ResourceManager.GetString("R21410", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21411() As String
            Get
                Return ResourceManager.GetString("R21411", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21412() As String
            Get
                Return ResourceManager.GetString("R21412", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21413() As String
            Get
                Return ResourceManager.GetString("R21413", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21414() As String
            Get
                Return ResourceManager.GetString("R21414", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21415() As String
            Get
                Return ResourceManager.GetString("R21415", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21416() As String
            Get
                Return ResourceManager.GetString("R21416", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21417() As String
            Get
                Return ResourceManager.GetString("R21417", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21418() As String
            Get
                Return ResourceManager.GetString("R21418", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21419() As String
            Get
                Return ResourceManager.GetString("R21419", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21420() As String
            Get
                Return ResourceManager.GetString("R21420", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21421() As String
            Get
                Return ResourceManager.GetString("R21421", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21422() As String
            Get
                Return ResourceManager.GetString("R21422", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21423() As String
            Get
                Return ResourceManager.GetString("R21423", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21424() As String
            Get
                Return ResourceManager.GetString("R21424", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21425() As String
            Get
                Return ResourceManager.GetString("R21425", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21426() As String
            Get
                Return ResourceManager.GetString("R21426", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21427() As String
            Get
                Return ResourceManager.GetString("R21427", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21428() As String
            Get
                Return ResourceManager.GetString("R21428", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21429() As String
            Get
                Return ResourceManager.GetString("R21429", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21430() As String
            Get
                Return ResourceManager.GetString("R21430", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21431() As String
            Get
                Return ResourceManager.GetString("R21431", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21432() As String
            Get
                Return ResourceManager.GetString("R21432", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21433() As String
            Get
                Return ResourceManager.GetString("R21433", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21434() As String
            Get
                Return ResourceManager.GetString("R21434", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21435() As String
            Get
                Return ResourceManager.GetString("R21435", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21436() As String
            Get
                Return ResourceManager.GetString("R21436", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21437() As String
            Get
                Return ResourceManager.GetString("R21437", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21438() As String
            Get
                Return ResourceManager.GetString("R21438", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21439() As String
            Get
                Return ResourceManager.GetString("R21439", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21440() As String
            Get
                Return ResourceManager.GetString("R21440", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21441() As String
            Get
                Return ResourceManager.GetString("R21441", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21442() As String
            Get
                Return ResourceManager.GetString("R21442", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21443() As String
            Get
                Return ResourceManager.GetString("R21443", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21444() As String
            Get
                Return ResourceManager.GetString("R21444", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21445() As String
            Get
                Return ResourceManager.GetString("R21445", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21446() As String
            Get
                Return ResourceManager.GetString("R21446", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21447() As String
            Get
                Return ResourceManager.GetString("R21447", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21448() As String
            Get
                Return ResourceManager.GetString("R21448", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21449() As String
            Get
                Return ResourceManager.GetString("R21449", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21450() As String
            Get
                Return ResourceManager.GetString("R21450", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21451() As String
            Get
                Return ResourceManager.GetString("R21451", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21452() As String
            Get
                Return ResourceManager.GetString("R21452", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21453() As String
            Get
                Return ResourceManager.GetString("R21453", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21454() As String
            Get
                Return ResourceManager.GetString("R21454", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21455() As String
            Get
                Return ResourceManager.GetString("R21455", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21456() As String
            Get
                Return ResourceManager.GetString("R21456", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21457() As String
            Get
                Return ResourceManager.GetString("R21457", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21458() As String
            Get
                Return ResourceManager.GetString("R21458", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21459() As String
            Get
                Return ResourceManager.GetString("R21459", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21460() As String
            Get
                Return ResourceManager.GetString("R21460", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21461() As String
            Get
                Return ResourceManager.GetString("R21461", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21462() As String
            Get
                Return ResourceManager.GetString("R21462", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21463() As String
            Get
                Return ResourceManager.GetString("R21463", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21464() As String
            Get
                Return ResourceManager.GetString("R21464", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21465() As String
            Get
                Return ResourceManager.GetString("R21465", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21466() As String
            Get
                Return ResourceManager.GetString("R21466", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21467() As String
            Get
                Return ResourceManager.GetString("R21467", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21468() As String
            Get
                Return ResourceManager.GetString("R21468", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21469() As String
            Get
                Return ResourceManager.GetString("R21469", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21470() As String
            Get
                Return ResourceManager.GetString("R21470", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21471() As String
            Get
                Return ResourceManager.GetString("R21471", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21472() As String
            Get
                Return ResourceManager.GetString("R21472", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21473() As String
            Get
                Return ResourceManager.GetString("R21473", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21474() As String
            Get
                Return ResourceManager.GetString("R21474", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21475() As String
            Get
                Return ResourceManager.GetString("R21475", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21476() As String
            Get
                Return ResourceManager.GetString("R21476", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21477() As String
            Get
                Return ResourceManager.GetString("R21477", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21478() As String
            Get
                Return ResourceManager.GetString("R21478", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21479() As String
            Get
                Return ResourceManager.GetString("R21479", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21480() As String
            Get
                Return ResourceManager.GetString("R21480", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21600() As String
            Get
                Return ResourceManager.GetString("R21600", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21601() As String
            Get
                Return ResourceManager.GetString("R21601", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21602() As String
            Get
                Return ResourceManager.GetString("R21602", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21603() As String
            Get
                Return ResourceManager.GetString("R21603", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21604() As String
            Get
                Return ResourceManager.GetString("R21604", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21605() As String
            Get
                Return ResourceManager.GetString("R21605", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21606() As String
            Get
                Return ResourceManager.GetString("R21606", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21607() As String
            Get
                Return ResourceManager.GetString("R21607", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21608() As String
            Get
                Return ResourceManager.GetString("R21608", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21609() As String
            Get
                Return ResourceManager.GetString("R21609", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21610() As String
            Get
                Return ResourceManager.GetString("R21610", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21616() As String
            Get
                Return ResourceManager.GetString("R21616", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21617() As String
            Get
                Return ResourceManager.GetString("R21617", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21618() As String
            Get
                Return ResourceManager.GetString("R21618", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21619() As String
            Get
                Return ResourceManager.GetString("R21619", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21620() As String
            Get
                Return ResourceManager.GetString("R21620", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21621() As String
            Get
                Return ResourceManager.GetString("R21621", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21622() As String
            Get
                Return ResourceManager.GetString("R21622", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21623() As String
            Get
                Return ResourceManager.GetString("R21623", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21624() As String
            Get
                Return ResourceManager.GetString("R21624", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21625() As String
            Get
                Return ResourceManager.GetString("R21625", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21626() As String
            Get
                Return ResourceManager.GetString("R21626", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21627() As String
            Get
                Return ResourceManager.GetString("R21627", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21628() As String
            Get
                Return ResourceManager.GetString("R21628", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21629() As String
            Get
                Return ResourceManager.GetString("R21629", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21630() As String
            Get
                Return ResourceManager.GetString("R21630", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21631() As String
            Get
                Return ResourceManager.GetString("R21631", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21632() As String
            Get
                Return ResourceManager.GetString("R21632", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21633() As String
            Get
                Return ResourceManager.GetString("R21633", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21634() As String
            Get
                Return ResourceManager.GetString("R21634", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21635() As String
            Get
                Return ResourceManager.GetString("R21635", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21636() As String
            Get
                Return ResourceManager.GetString("R21636", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21637() As String
            Get
                Return ResourceManager.GetString("R21637", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21638() As String
            Get
                Return ResourceManager.GetString("R21638", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21639() As String
            Get
                Return ResourceManager.GetString("R21639", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R21640() As String
            Get
                Return ResourceManager.GetString("R21640", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
