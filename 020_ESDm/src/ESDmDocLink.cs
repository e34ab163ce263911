/// <summary>
/// Links DocId to LinktoDocId with a Dependon value; loading marks it stored.
/// </summary>
public class ESDmDocLink : ESDmBase
{

    public int DocId;

    public int LinktoDocId;

    public int Dependon;

    internal override void OnLoaded()
    {
        ExistsInDB = true;
    }
}
