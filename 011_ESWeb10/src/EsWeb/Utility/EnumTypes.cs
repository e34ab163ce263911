namespace EsWeb.Utility
{
    /// <summary>
    /// Mixed is -2 and the rest run 1 to 24 without gaps. Neither 0 nor -1 has a member.
    /// </summary>
    public enum CESShapeType
    {
        CESShapeTypeMixed = -2,
        CESAutoShape = 1,
        CESCallout = 2,
        CESChart = 3,
        CESComment = 4,
        CESFreeform = 5,
        CESGroup = 6,
        CESEmbeddedOLEObject = 7,
        CESFormControl = 8,
        CESLine = 9,
        CESLinkedOLEObject = 10,
        CESLinkedPicture = 11,
        CESOLEControlObject = 12,
        CESPicture = 13,
        CESPlaceholder = 14,
        CESTextEffect = 15,
        CESMedia = 16,
        CESTextBox = 17,
        CESScriptAnchor = 18,
        CESTable = 19,
        CESCanvas = 20,
        CESDiagram = 21,
        CESInk = 22,
        CESInkComment = 23,
        CESIndependentControl = 24
    }

    public enum rngType
    {
        /// <summary>
        /// Specific is 0, the default.
        /// </summary>
        Specific = 0,
        All=1,
        None=2
    }
     
    
}
