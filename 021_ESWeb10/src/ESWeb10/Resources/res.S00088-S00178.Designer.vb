Namespace ESWeb10.Resources
Partial Public Class res

#If DUPLICATE_COPY Then ' res.vb holds the built copy
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
#End If

    Public Shared ReadOnly Property S00088() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1578), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00089() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1594), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00090() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1610), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00091() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1626), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00092() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1642), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00093() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1658), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00094() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1674), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00095() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1690), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00096() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1706), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00097() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1722), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00098() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1738), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00099() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1754), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00100() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1770), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00101() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1786), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00102() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1802), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00103() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1818), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00104() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1834), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00105() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1850), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00106() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1866), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00107() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1882), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00108() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1898), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00109() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1914), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00110() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1930), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00111() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1946), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00112() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1962), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00113() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1978), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00114() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(1994), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00115() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2010), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00116() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2026), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00117() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2042), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00118() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2058), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00119() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2074), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00120() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2090), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00121() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2106), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00122() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2122), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00123() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2138), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00124() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2154), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00125() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2170), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00126() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2186), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00127() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2202), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00128() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2218), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00129() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2234), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00130() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2250), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00131() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2266), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00132() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2282), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00133() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2298), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00134() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2314), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00135() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2330), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00136() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2346), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00137() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2362), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00138() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2378), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00139() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2394), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00140() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2410), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00141() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2426), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00142() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2442), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00143() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2458), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00144() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2474), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00145() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2490), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00146() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2506), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00147() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2522), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00148() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2538), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00149() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2554), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00150() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2570), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00151() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2586), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00152() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2602), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00153() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2618), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00154() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2634), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00155() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2650), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00156() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2666), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00157() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2682), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00158() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2698), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00159() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2714), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00160() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2730), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00161() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2746), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00162() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2762), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00163() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2778), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00164() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2794), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00165() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2810), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00166() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2826), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00167() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2842), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00168() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2858), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00169() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2874), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00170() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2890), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00171() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2906), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00172() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2922), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00173() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2938), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00174() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2954), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00175() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2970), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00176() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(2986), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00177() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(3002), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00178() As String
        Get
            Return ResourceManager.GetString(StringProtection.StringDecoder.Decode(3018), resourceCulture)
        End Get
    End Property
End Class
End Namespace
