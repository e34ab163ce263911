Option Strict On
Option Explicit On


Namespace ESWeb10.Resources
    
    Partial Public Class res
        
        Public Shared ReadOnly Property S00741() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11770), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00742() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11786), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00743() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11802), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00744() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11818), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00745() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11834), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00746() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11850), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00747() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11866), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00748() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11882), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00749() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11898), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00750() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11914), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00751() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11930), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00752() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11946), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00753() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11962), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00754() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11978), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00755() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(11994), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00756() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12010), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00757() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12026), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00758() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12042), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00759() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12058), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00760() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12074), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00761() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12090), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00762() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12106), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00763() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12122), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00764() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12138), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00765() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12154), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00766() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12170), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00767() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12186), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00768() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12202), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00769() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12218), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00770() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12234), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00771() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12250), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00772() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12266), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00773() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12282), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00774() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12298), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00775() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12314), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00776() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12330), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00777() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12346), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00778() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12362), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00779() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12378), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00780() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12394), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00781() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12410), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00782() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12426), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00783() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12442), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00784() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12458), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00785() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12474), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00786() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12490), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00787() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12506), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00788() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12522), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00789() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12538), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00790() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12554), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00791() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12570), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00792() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12586), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00793() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12602), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00794() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12618), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00795() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12634), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00796() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12650), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00797() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12666), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00798() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12682), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00799() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12698), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00800() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12714), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00801() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12730), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00802() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12746), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00803() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12762), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00804() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12778), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00805() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12794), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00806() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12810), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00807() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12826), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00808() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12842), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00809() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12858), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00810() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12874), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00811() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12890), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00812() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12906), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00813() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12922), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00814() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12938), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00815() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12954), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00816() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12970), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01000() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(12986), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01001() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13002), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01002() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13018), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01003() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13034), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01004() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13050), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01005() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13066), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01006() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13082), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01007() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13098), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01008() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13114), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01009() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13130), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01010() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13146), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01011() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13162), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01012() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13178), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01013() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13194), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S01014() As String
            Get
                Return ResourceManager.GetString(StringTable.Strings.Decode(13210), resourceCulture)
            End Get
        End Property
    End Class
End Namespace
