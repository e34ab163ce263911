/*
 * Holds a dashboard theme's styles and picture paths and exports it. ToXml writes each property
 * except ThemeId_0 as an attribute of a Theme element. As a side effect, it copies each picture
 * file that exists under the application's ESBI folder to the same relative location under
 * savePath, creating folders as needed. Only the attribute XML is returned; the copied files are
 * the method's other output.
 */
using System;
using System.IO;
using System.Xml;

public class ESBITheme
{
    string bgPic;
    bool builtIn = false;
    string componentBGPic;
    string componentContentStyle;
    string componentTitleStyle;
    /// <summary>
    /// isDefault is an int rather than a bool, and ToXml writes the number as it is.
    /// </summary>
    int isDefault = 0;
    string leftNavStyle;
    string panelStyle;
    string previewPic;
    string styles;
    int themeId = 0;
    /// <summary>
    /// themeId0 is kept apart from themeId, and ToXml does not write it.
    /// </summary>
    int themeId0 = 0;
    string themeName;
    string topStyle;
    string workZoneStyle;

    /// <summary>
    /// 正文背景图
    /// </summary>
    public string BGPic
    {
        get
        {
            return this.bgPic;
        }
        set
        {
            this.bgPic = value;
        }
    }

    /// <summary>
    /// 是否系统内置
    /// </summary>
    public bool BuiltIn
    {
        get
        {
            return this.builtIn;
        }
        set
        {
            this.builtIn = value;
        }
    }

    /// <summary>
    /// 组件面板背景图
    /// </summary>
    public string ComponentBGPic
    {
        get
        {
            return this.componentBGPic;
        }
        set
        {
            this.componentBGPic = value;
        }
    }

    /// <summary>
    /// 组件面板内容区样式
    /// </summary>
    public string ComponentContentStyle
    {
        get
        {
            return this.componentContentStyle;
        }
        set
        {
            this.componentContentStyle = value;
        }
    }

    /// <summary>
    /// 组件面板标题样式
    /// </summary>
    public string ComponentTitleStyle
    {
        get
        {
            return this.componentTitleStyle;
        }
        set
        {
            this.componentTitleStyle = value;
        }
    }

    /// <summary>
    /// 是否默认主题
    /// </summary>
    public int IsDefault
    {
        get
        {
            return this.isDefault;
        }
        set
        {
            this.isDefault = value;
        }
    }

    /// <summary>
    /// 左导航样式
    /// </summary>
    public string LeftNavStyle
    {
        get
        {
            return this.leftNavStyle;
        }
        set
        {
            this.leftNavStyle = value;
        }
    }

    /// <summary>
    /// 工作区面板样式
    /// </summary>
    public string PanelStyle
    {
        get
        {
            return this.panelStyle;
        }
        set
        {
            this.panelStyle = value;
        }
    }

    /// <summary>
    /// 预览图
    /// </summary>
    public string PreviewPic
    {
        get
        {
            return this.previewPic;
        }
        set
        {
            this.previewPic = value;
        }
    }

    /// <summary>
    /// 样式表
    /// </summary>
    public string Styles
    {
        get
        {
            return this.styles;
        }
        set
        {
            this.styles = value;
        }
    }

    /// <summary>
    /// 唯一标识
    /// </summary>
    public int ThemeId
    {
        get
        {
            return this.themeId;
        }
        set
        {
            this.themeId = value;
        }
    }

    /// <summary>
    /// 关联的看板ID
    /// </summary>
    public int ThemeId_0
    {
        get
        {
            return this.themeId0;
        }
        set
        {
            this.themeId0 = value;
        }
    }

    /// <summary>
    /// 主题名
    /// </summary>
    public string ThemeName
    {
        get
        {
            return this.themeName;
        }
        set
        {
            this.themeName = value;
        }
    }

    /// <summary>
    /// 顶部面板样式
    /// </summary>
    public string TopStyle
    {
        get
        {
            return this.topStyle;
        }
        set
        {
            this.topStyle = value;
        }
    }

    /// <summary>
    /// 工作区背景样式
    /// </summary>
    public string WorkZoneStyle
    {
        get
        {
            return this.workZoneStyle;
        }
        set
        {
            this.workZoneStyle = value;
        }
    }

    /// <summary>
    /// savePath must not be null, because EndsWith is called on it directly. Picture copies
    /// overwrite files that already exist at the target.
    /// </summary>
    public string ToXml(string savePath)
    {
        XmlDocument doc = new XmlDocument();
        XmlElement rootXml = doc.CreateElement("Theme");

        rootXml.SetAttribute("BGPic", BGPic);
        // BuiltIn uses the same "1" or "0" form as the dashboard's flags.
        rootXml.SetAttribute("BuiltIn", BuiltIn ? "1" : "0");
        rootXml.SetAttribute("ComponentBGPic", ComponentBGPic);
        rootXml.SetAttribute("ComponentContentStyle", ComponentContentStyle);
        rootXml.SetAttribute("ComponentTitleStyle", ComponentTitleStyle);
        rootXml.SetAttribute("IsDefault", IsDefault.ToString());
        rootXml.SetAttribute("LeftNavStyle", LeftNavStyle);
        rootXml.SetAttribute("PanelStyle", PanelStyle);
        rootXml.SetAttribute("PreviewPic", PreviewPic);
        rootXml.SetAttribute("Styles", Styles);
        rootXml.SetAttribute("ThemeId", ThemeId.ToString());        
        rootXml.SetAttribute("ThemeName", ThemeName);
        rootXml.SetAttribute("TopStyle", TopStyle);
        rootXml.SetAttribute("WorkZoneStyle", WorkZoneStyle);

        // A trailing separator is removed because picture paths are appended by plain
        // concatenation. With '\' as the separator, savePath "out\" plus "/img/bg.png" gives
        // "out\img\bg.png" instead of "out\\img\bg.png".
        if (savePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
        {
            savePath = savePath.Substring(0, savePath.Length - 1);
        }

        // Source paths are built by concatenating onto appRootPath, not with Path.Combine, so the
        // joining separator has to come from the picture path itself.
        string appRootPath = Pubfunc.FileSpec(Pubfunc.GetESAppPath(), "ESBI");
        string sourcePath;
        string targetPath;
        // tmpFolder is shared by all three copy blocks and refilled through ref each time. It
        // starts as an empty string because a ref argument must be assigned first.
        string tmpFolder = "";
        #region 复制图片文件
        // A picture is skipped when its property is null or empty, or when the source file is
        // absent. A missing image therefore produces neither an error nor a copy.
        if (!string.IsNullOrEmpty(BGPic))
        {
            //正文背景图
            sourcePath = appRootPath + BGPic.Replace('/', Path.DirectorySeparatorChar);
            if (File.Exists(sourcePath))//复制文件
            {
                targetPath = savePath + BGPic.Replace('/', Path.DirectorySeparatorChar);
                // The code then uses tmpFolder as the folder to create before copying.
                Pubfunc.GetPureFileName(targetPath, ref tmpFolder);
                if (!File.Exists(tmpFolder))
                {
                    // Creates any missing parent folders in one call and leaves an existing folder
                    // as it is.
                    Directory.CreateDirectory(tmpFolder);
                }
                // The overwrite flag means exporting twice to the same savePath replaces the
                // earlier copy.
                File.Copy(sourcePath, targetPath, true);
            }
        }
        // Same copy steps as for BGPic, applied to the component panel picture.
        if (!string.IsNullOrEmpty(ComponentBGPic))
        {
            //组件面板背景图
            sourcePath = appRootPath + ComponentBGPic.Replace('/', Path.DirectorySeparatorChar);
            if (File.Exists(sourcePath))
            {
                targetPath = savePath + ComponentBGPic.Replace('/', Path.DirectorySeparatorChar);
                Pubfunc.GetPureFileName(targetPath, ref tmpFolder);
                if (!File.Exists(tmpFolder))
                {
                    Directory.CreateDirectory(tmpFolder);
                }
                File.Copy(sourcePath, targetPath, true);
            }
        }
        // Same copy steps again, for the preview picture.
        if (!string.IsNullOrEmpty(PreviewPic))
        {
            //预览图
            sourcePath = appRootPath + PreviewPic.Replace('/', Path.DirectorySeparatorChar);
            if (File.Exists(sourcePath))
            {
                targetPath = savePath + PreviewPic.Replace('/', Path.DirectorySeparatorChar);
                Pubfunc.GetPureFileName(targetPath, ref tmpFolder);
                if (!File.Exists(tmpFolder))
                {
                    Directory.CreateDirectory(tmpFolder);
                }
                File.Copy(sourcePath, targetPath, true);
            }
        }
        #endregion

        // Only the Theme element's markup is returned. rootXml was never attached to doc, and doc
        // is then dropped.
        return rootXml.OuterXml;
    }
}
