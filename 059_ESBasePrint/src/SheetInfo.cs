/// <summary>
/// Holds a sheet id together with the page width and height that LoadSheetInfo derives from its
/// paper size and orientation; RenderPage sizes bitmaps from it and caches one per page.
/// </summary>
internal class SheetInfo
{
    private int sheetId;

    private int width;

    private int height;

    internal int SheetId
    {
        get
        {
            return sheetId;
        }
        set
        {
            sheetId = value;
        }
    }

    internal int Width
    {
        get
        {
            return width;
        }
        set
        {
            width = value;
        }
    }

    internal int Height
    {
        get
        {
            return height;
        }
        set
        {
            height = value;
        }
    }
}
