[System.Diagnostics.DebuggerNonUserCode()]
[System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
internal class ResourceStrings
{

    private static global::System.Resources.ResourceManager resourceMan;

    private static global::System.Globalization.CultureInfo resourceCulture;

    internal ResourceStrings()
    {
    }

    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    internal static global::System.Resources.ResourceManager ResourceManager
    {
        get
        {
            if ((object.ReferenceEquals(resourceMan, null)))
            {
                global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("\u200E\u200F\u200E\u200D\u206C\u206D\u206A\u202C\u202B\u202D\u202E\u202C\u202A\u206A\u202B\u202B\u202D\u206D\u200F\u202E\u202A\u202C\u206B\u200B\u206A\u200F\u200D\u200E\u202A\u200F\u202C\u206D\u202D\u202E\u200D\u206F\u200C\u202E\u200B\u200E\u202E", typeof(ResourceStrings).Assembly);
                resourceMan = temp;
            }
            return resourceMan;
        }
    }

    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
    internal static global::System.Globalization.CultureInfo Culture
    {
        get
        {
            return resourceCulture;
        }
        set
        {
            resourceCulture = value;
        }
    }

    internal static string StringR1
    {
        get
        {
            return ResourceManager.GetString("R1", resourceCulture);
        }
    }

    internal static string StringR10
    {
        get
        {
            return ResourceManager.GetString("R10", resourceCulture);
        }
    }

    internal static string StringR1000
    {
        get
        {
            return ResourceManager.GetString("R1000", resourceCulture);
        }
    }

    internal static string StringR11
    {
        get
        {
            return ResourceManager.GetString("R11", resourceCulture);
        }
    }

    internal static string StringR12
    {
        get
        {
            return ResourceManager.GetString("R12", resourceCulture);
        }
    }

    internal static string StringR13
    {
        get
        {
            return ResourceManager.GetString("R13", resourceCulture);
        }
    }

    internal static string StringR14
    {
        get
        {
            return ResourceManager.GetString("R14", resourceCulture);
        }
    }

    internal static string StringR15
    {
        get
        {
            return ResourceManager.GetString("R15", resourceCulture);
        }
    }

    internal static string StringR16
    {
        get
        {
            return ResourceManager.GetString("R16", resourceCulture);
        }
    }

    internal static string StringR17
    {
        get
        {
            return ResourceManager.GetString("R17", resourceCulture);
        }
    }

    internal static string StringR18
    {
        get
        {
            return ResourceManager.GetString("R18", resourceCulture);
        }
    }

    internal static string StringR2
    {
        get
        {
            return ResourceManager.GetString("R2", resourceCulture);
        }
    }

    internal static string StringR20
    {
        get
        {
            return ResourceManager.GetString("R20", resourceCulture);
        }
    }

    internal static string StringR21
    {
        get
        {
            return ResourceManager.GetString("R21", resourceCulture);
        }
    }

    internal static string StringR22
    {
        get
        {
            return ResourceManager.GetString("R22", resourceCulture);
        }
    }

    internal static string StringR22600
    {
        get
        {
            return ResourceManager.GetString("R22600", resourceCulture);
        }
    }

    internal static string StringR22601
    {
        get
        {
            return ResourceManager.GetString("R22601", resourceCulture);
        }
    }

    internal static string StringR22602
    {
        get
        {
            return ResourceManager.GetString("R22602", resourceCulture);
        }
    }

    internal static string StringR22603
    {
        get
        {
            return ResourceManager.GetString("R22603", resourceCulture);
        }
    }

    internal static string StringR22604
    {
        get
        {
            return ResourceManager.GetString("R22604", resourceCulture);
        }
    }

    internal static string StringR22605
    {
        get
        {
            return ResourceManager.GetString("R22605", resourceCulture);
        }
    }

    internal static string StringR22606
    {
        get
        {
            return ResourceManager.GetString("R22606", resourceCulture);
        }
    }

    internal static string StringR22607
    {
        get
        {
            return ResourceManager.GetString("R22607", resourceCulture);
        }
    }

    internal static string StringR22608
    {
        get
        {
            return ResourceManager.GetString("R22608", resourceCulture);
        }
    }

    internal static string StringR22609
    {
        get
        {
            return ResourceManager.GetString("R22609", resourceCulture);
        }
    }

    internal static string StringR22610
    {
        get
        {
            return ResourceManager.GetString("R22610", resourceCulture);
        }
    }

    internal static string StringR22611
    {
        get
        {
            return ResourceManager.GetString("R22611", resourceCulture);
        }
    }

    internal static string StringR22612
    {
        get
        {
            return ResourceManager.GetString("R22612", resourceCulture);
        }
    }

    internal static string StringR22613
    {
        get
        {
            return ResourceManager.GetString("R22613", resourceCulture);
        }
    }

    internal static string StringR22614
    {
        get
        {
            return ResourceManager.GetString("R22614", resourceCulture);
        }
    }

    internal static string StringR22615
    {
        get
        {
            return ResourceManager.GetString("R22615", resourceCulture);
        }
    }

    internal static string StringR22616
    {
        get
        {
            return ResourceManager.GetString("R22616", resourceCulture);
        }
    }

    internal static string StringR22617
    {
        get
        {
            return ResourceManager.GetString("R22617", resourceCulture);
        }
    }

    internal static string StringR22618
    {
        get
        {
            return ResourceManager.GetString("R22618", resourceCulture);
        }
    }

    internal static string StringR22619
    {
        get
        {
            return ResourceManager.GetString("R22619", resourceCulture);
        }
    }

    internal static string StringR22620
    {
        get
        {
            return ResourceManager.GetString("R22620", resourceCulture);
        }
    }

    internal static string StringR22621
    {
        get
        {
            return ResourceManager.GetString("R22621", resourceCulture);
        }
    }

    internal static string StringR22700
    {
        get
        {
            return ResourceManager.GetString("R22700", resourceCulture);
        }
    }

    internal static string StringR22701
    {
        get
        {
            return ResourceManager.GetString("R22701", resourceCulture);
        }
    }

    internal static string StringR22702
    {
        get
        {
            return ResourceManager.GetString("R22702", resourceCulture);
        }
    }

    internal static string StringR22703
    {
        get
        {
            return ResourceManager.GetString("R22703", resourceCulture);
        }
    }

    internal static string StringR22704
    {
        get
        {
            return ResourceManager.GetString("R22704", resourceCulture);
        }
    }

    internal static string StringR22705
    {
        get
        {
            return ResourceManager.GetString("R22705", resourceCulture);
        }
    }

    internal static string StringR22706
    {
        get
        {
            return ResourceManager.GetString("R22706", resourceCulture);
        }
    }

    internal static string StringR22707
    {
        get
        {
            return ResourceManager.GetString("R22707", resourceCulture);
        }
    }

    internal static string StringR22708
    {
        get
        {
            return ResourceManager.GetString("R22708", resourceCulture);
        }
    }

    internal static string StringR22709
    {
        get
        {
            return ResourceManager.GetString("R22709", resourceCulture);
        }
    }

    internal static string StringR22710
    {
        get
        {
            return ResourceManager.GetString("R22710", resourceCulture);
        }
    }

    internal static string StringR22711
    {
        get
        {
            return ResourceManager.GetString("R22711", resourceCulture);
        }
    }

    internal static string StringR22712
    {
        get
        {
            return ResourceManager.GetString("R22712", resourceCulture);
        }
    }

    internal static string StringR22713
    {
        get
        {
            return ResourceManager.GetString("R22713", resourceCulture);
        }
    }

    internal static string StringR23
    {
        get
        {
            return ResourceManager.GetString("R23", resourceCulture);
        }
    }

    internal static string StringR23400
    {
        get
        {
            return ResourceManager.GetString("R23400", resourceCulture);
        }
    }

    internal static string StringR23401
    {
        get
        {
            return ResourceManager.GetString("R23401", resourceCulture);
        }
    }

    internal static string StringR23402
    {
        get
        {
            return ResourceManager.GetString("R23402", resourceCulture);
        }
    }

    internal static string StringR23403
    {
        get
        {
            return ResourceManager.GetString("R23403", resourceCulture);
        }
    }

    internal static string StringR23404
    {
        get
        {
            return ResourceManager.GetString("R23404", resourceCulture);
        }
    }

    internal static string StringR23405
    {
        get
        {
            return ResourceManager.GetString("R23405", resourceCulture);
        }
    }

    internal static string StringR23406
    {
        get
        {
            return ResourceManager.GetString("R23406", resourceCulture);
        }
    }

    internal static string StringR23407
    {
        get
        {
            return ResourceManager.GetString("R23407", resourceCulture);
        }
    }

    internal static string StringR23701
    {
        get
        {
            return ResourceManager.GetString("R23701", resourceCulture);
        }
    }

    internal static string StringR23702
    {
        get
        {
            return ResourceManager.GetString("R23702", resourceCulture);
        }
    }

    internal static string StringR23703
    {
        get
        {
            return ResourceManager.GetString("R23703", resourceCulture);
        }
    }

    internal static string StringR23704
    {
        get
        {
            return ResourceManager.GetString("R23704", resourceCulture);
        }
    }

    internal static string StringR23705
    {
        get
        {
            return ResourceManager.GetString("R23705", resourceCulture);
        }
    }

    internal static string StringR23706
    {
        get
        {
            return ResourceManager.GetString("R23706", resourceCulture);
        }
    }

    internal static string StringR23707
    {
        get
        {
            return ResourceManager.GetString("R23707", resourceCulture);
        }
    }

    internal static string StringR23708
    {
        get
        {
            return ResourceManager.GetString("R23708", resourceCulture);
        }
    }

    internal static string StringR23709
    {
        get
        {
            return ResourceManager.GetString("R23709", resourceCulture);
        }
    }

    internal static string StringR23710
    {
        get
        {
            return ResourceManager.GetString("R23710", resourceCulture);
        }
    }

    internal static string StringR23711
    {
        get
        {
            return ResourceManager.GetString("R23711", resourceCulture);
        }
    }

    internal static string StringR23712
    {
        get
        {
            return ResourceManager.GetString("R23712", resourceCulture);
        }
    }

    internal static string StringR23713
    {
        get
        {
            return ResourceManager.GetString("R23713", resourceCulture);
        }
    }

    internal static string StringR23714
    {
        get
        {
            return ResourceManager.GetString("R23714", resourceCulture);
        }
    }

    internal static string StringR23715
    {
        get
        {
            return ResourceManager.GetString("R23715", resourceCulture);
        }
    }

    internal static string StringR23716
    {
        get
        {
            return ResourceManager.GetString("R23716", resourceCulture);
        }
    }

    internal static string StringR23717
    {
        get
        {
            return ResourceManager.GetString("R23717", resourceCulture);
        }
    }

    internal static string StringR23718
    {
        get
        {
            return ResourceManager.GetString("R23718", resourceCulture);
        }
    }

    internal static string StringR23719
    {
        get
        {
            return ResourceManager.GetString("R23719", resourceCulture);
        }
    }

    internal static string StringR23720
    {
        get
        {
            return ResourceManager.GetString("R23720", resourceCulture);
        }
    }

    internal static string StringR23721
    {
        get
        {
            return ResourceManager.GetString("R23721", resourceCulture);
        }
    }

    internal static string StringR23722
    {
        get
        {
            return ResourceManager.GetString("R23722", resourceCulture);
        }
    }

    internal static string StringR23723
    {
        get
        {
            return ResourceManager.GetString("R23723", resourceCulture);
        }
    }

    internal static string StringR23724
    {
        get
        {
            return ResourceManager.GetString("R23724", resourceCulture);
        }
    }

    internal static string StringR23725
    {
        get
        {
            return ResourceManager.GetString("R23725", resourceCulture);
        }
    }

    internal static string StringR23726
    {
        get
        {
            return ResourceManager.GetString("R23726", resourceCulture);
        }
    }

    internal static string StringR23727
    {
        get
        {
            return ResourceManager.GetString("R23727", resourceCulture);
        }
    }

    internal static string StringR23728
    {
        get
        {
            return ResourceManager.GetString("R23728", resourceCulture);
        }
    }

    internal static string StringR23729
    {
        get
        {
            return ResourceManager.GetString("R23729", resourceCulture);
        }
    }

    internal static string StringR23730
    {
        get
        {
            return ResourceManager.GetString("R23730", resourceCulture);
        }
    }

    internal static string StringR23731
    {
        get
        {
            return ResourceManager.GetString("R23731", resourceCulture);
        }
    }

    internal static string StringR23732
    {
        get
        {
            return ResourceManager.GetString("R23732", resourceCulture);
        }
    }

    internal static string StringR24
    {
        get
        {
            return ResourceManager.GetString("R24", resourceCulture);
        }
    }

    internal static string StringR25
    {
        get
        {
            return ResourceManager.GetString("R25", resourceCulture);
        }
    }

    internal static string StringR26
    {
        get
        {
            return ResourceManager.GetString("R26", resourceCulture);
        }
    }

    internal static string StringR27
    {
        get
        {
            return ResourceManager.GetString("R27", resourceCulture);
        }
    }

    internal static string StringR28
    {
        get
        {
            return ResourceManager.GetString("R28", resourceCulture);
        }
    }

    internal static string StringR29
    {
        get
        {
            return ResourceManager.GetString("R29", resourceCulture);
        }
    }

    internal static string StringR3
    {
        get
        {
            return ResourceManager.GetString("R3", resourceCulture);
        }
    }

    internal static string StringR30
    {
        get
        {
            return ResourceManager.GetString("R30", resourceCulture);
        }
    }

    internal static string StringR31
    {
        get
        {
            return ResourceManager.GetString("R31", resourceCulture);
        }
    }

    internal static string StringR32
    {
        get
        {
            return ResourceManager.GetString("R32", resourceCulture);
        }
    }

    internal static string StringR33
    {
        get
        {
            return ResourceManager.GetString("R33", resourceCulture);
        }
    }

    internal static string StringR34
    {
        get
        {
            return ResourceManager.GetString("R34", resourceCulture);
        }
    }

    internal static string StringR35
    {
        get
        {
            return ResourceManager.GetString("R35", resourceCulture);
        }
    }

    internal static string StringR36
    {
        get
        {
            return ResourceManager.GetString("R36", resourceCulture);
        }
    }

    internal static string StringR37
    {
        get
        {
            return ResourceManager.GetString("R37", resourceCulture);
        }
    }

    internal static string StringR38
    {
        get
        {
            return ResourceManager.GetString("R38", resourceCulture);
        }
    }

    internal static string StringR39
    {
        get
        {
            return ResourceManager.GetString("R39", resourceCulture);
        }
    }

    internal static string StringR4
    {
        get
        {
            return ResourceManager.GetString("R4", resourceCulture);
        }
    }

    internal static string StringR40
    {
        get
        {
            return ResourceManager.GetString("R40", resourceCulture);
        }
    }

    internal static string StringR41
    {
        get
        {
            return ResourceManager.GetString("R41", resourceCulture);
        }
    }

    internal static string StringR42
    {
        get
        {
            return ResourceManager.GetString("R42", resourceCulture);
        }
    }

    internal static string StringR43
    {
        get
        {
            return ResourceManager.GetString("R43", resourceCulture);
        }
    }

    internal static string StringR44
    {
        get
        {
            return ResourceManager.GetString("R44", resourceCulture);
        }
    }

    internal static string StringR45
    {
        get
        {
            return ResourceManager.GetString("R45", resourceCulture);
        }
    }

    internal static string StringR46
    {
        get
        {
            return ResourceManager.GetString("R46", resourceCulture);
        }
    }

    internal static string StringR47
    {
        get
        {
            return ResourceManager.GetString("R47", resourceCulture);
        }
    }

    internal static string StringR48
    {
        get
        {
            return ResourceManager.GetString("R48", resourceCulture);
        }
    }

    internal static string StringR49
    {
        get
        {
            return ResourceManager.GetString("R49", resourceCulture);
        }
    }

    internal static string StringR5
    {
        get
        {
            return ResourceManager.GetString("R5", resourceCulture);
        }
    }

    internal static string StringR50
    {
        get
        {
            return ResourceManager.GetString("R50", resourceCulture);
        }
    }

    internal static string StringR51
    {
        get
        {
            return ResourceManager.GetString("R51", resourceCulture);
        }
    }

    internal static string StringR52
    {
        get
        {
            return ResourceManager.GetString("R52", resourceCulture);
        }
    }

    internal static string StringR53
    {
        get
        {
            return ResourceManager.GetString("R53", resourceCulture);
        }
    }

    internal static string StringR54
    {
        get
        {
            return ResourceManager.GetString("R54", resourceCulture);
        }
    }

    internal static string StringR55
    {
        get
        {
            return ResourceManager.GetString("R55", resourceCulture);
        }
    }

    internal static string StringR56
    {
        get
        {
            return ResourceManager.GetString("R56", resourceCulture);
        }
    }

    internal static string StringR57
    {
        get
        {
            return ResourceManager.GetString("R57", resourceCulture);
        }
    }

    internal static string StringR58
    {
        get
        {
            return ResourceManager.GetString("R58", resourceCulture);
        }
    }

    internal static string StringR59
    {
        get
        {
            return ResourceManager.GetString("R59", resourceCulture);
        }
    }

    internal static string StringR6
    {
        get
        {
            return ResourceManager.GetString("R6", resourceCulture);
        }
    }

    internal static string StringR60
    {
        get
        {
            return ResourceManager.GetString("R60", resourceCulture);
        }
    }

    internal static string StringR61
    {
        get
        {
            return ResourceManager.GetString("R61", resourceCulture);
        }
    }

    internal static string StringR62
    {
        get
        {
            return ResourceManager.GetString("R62", resourceCulture);
        }
    }

    internal static string StringR63
    {
        get
        {
            return ResourceManager.GetString("R63", resourceCulture);
        }
    }

    internal static string StringR64
    {
        get
        {
            return ResourceManager.GetString("R64", resourceCulture);
        }
    }

    internal static string StringR65
    {
        get
        {
            return ResourceManager.GetString("R65", resourceCulture);
        }
    }

    internal static string StringR66
    {
        get
        {
            return ResourceManager.GetString("R66", resourceCulture);
        }
    }

    internal static string StringR67
    {
        get
        {
            return ResourceManager.GetString("R67", resourceCulture);
        }
    }

    internal static string StringR68
    {
        get
        {
            return ResourceManager.GetString("R68", resourceCulture);
        }
    }

    internal static string StringR69
    {
        get
        {
            return ResourceManager.GetString("R69", resourceCulture);
        }
    }

    internal static string StringR7
    {
        get
        {
            return ResourceManager.GetString("R7", resourceCulture);
        }
    }

    internal static string StringR70
    {
        get
        {
            return ResourceManager.GetString("R70", resourceCulture);
        }
    }

    internal static string StringR71
    {
        get
        {
            return ResourceManager.GetString("R71", resourceCulture);
        }
    }

    internal static string StringR72
    {
        get
        {
            return ResourceManager.GetString("R72", resourceCulture);
        }
    }

    internal static string StringR73
    {
        get
        {
            return ResourceManager.GetString("R73", resourceCulture);
        }
    }

    internal static string StringR74
    {
        get
        {
            return ResourceManager.GetString("R74", resourceCulture);
        }
    }

    internal static string StringR75
    {
        get
        {
            return ResourceManager.GetString("R75", resourceCulture);
        }
    }

    internal static string StringR8
    {
        get
        {
            return ResourceManager.GetString("R8", resourceCulture);
        }
    }

    internal static string StringR8302
    {
        get
        {
            return ResourceManager.GetString("R8302", resourceCulture);
        }
    }

    internal static string StringR9
    {
        get
        {
            return ResourceManager.GetString("R9", resourceCulture);
        }
    }

    internal static string StringR98
    {
        get
        {
            return ResourceManager.GetString("R98", resourceCulture);
        }
    }

    internal static string StringR99
    {
        get
        {
            return ResourceManager.GetString("R99", resourceCulture);
        }
    }
}
