/// <summary>
/// A class of CAD writers (table ES_CaxWriterClass), read and written by ESCaxWriterClassRepo.
/// </summary>
public class ESCaxWriterClass : cBOClass
{
}
