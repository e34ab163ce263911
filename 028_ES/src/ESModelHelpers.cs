/// <summary>
/// Pairs a FilePropType with a target given by BindRtfId and BindRtfName, each held in a plain
/// settable property; ESRtFldFilePropBinds derives from BOList over these pairs, and FilePropType
/// names six file properties.
/// </summary>
public class ESRtFldFilePropBind
{
  private FilePropType type;
  private int bindRtfId;
  private string bindRtfName;
  public FilePropType Type {
    get {
      return type;
    }
    set {
      type = value;
    }
  }
  public int BindRtfId {
    get {
      return bindRtfId;
    }
    set {
      bindRtfId = value;
    }
  }
  public string BindRtfName {
    get {
      return bindRtfName;
    }
    set {
      bindRtfName = value;
    }
  }
}
public class ESRtFldFilePropBinds : BOList<ESRtFldFilePropBind>
{
}
public enum FilePropType
{
  FileName,
  FileExt,
  FileLength,
  UpdateTime,
  MD5,
  Base64
}
