/// <summary>
/// Receivers of a message rule (MsgTarget, comma-separated); the value is the Target written with
/// each message: the form's messager or its passer.
/// </summary>
public enum Enum_RuleMsgTarget
{
    rmtOpRcMsger = 0,
    rmtOpRcPasser = 1
}
