/// <summary>
/// Message ids of the 2D bar-code definition errors that ESStd2dBarCode raises through SetErr;
/// the texts live in the message resources, keyed by these ids (1543 is the id SetPart uses for a
/// part index that is not there).
/// </summary>
public enum CESErrors
{
    CS_ERR_BAD_2DBARCODE = 1542,
    CS_ERR_INVALID_OWDID = 1543
}
