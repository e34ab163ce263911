/*
 * Short-message records come in a sent kind and a received kind, sharing a queue id, phone number,
 * text and state, and a list of them can be exported to a grid or a text file. Each record writes
 * its own XML attributes and its own text line. The list exports by calling each item's ToXml or
 * ToString in list order. Attribute names and format strings are looked up through
 * ResourceExternal.Name by number.
 */
using System;
using System.Text;
using System.Xml;
using System.IO;

public class CESType_Sm : BOItem
{
    public int SmId;
    public int SmId_0;
    /// <summary>The message's id in the queue (SmId).</summary>
    public int SmsQId { get { return SmId; } set { SmId = value; } }
    public string MobilePhone;
    public string SmText;
    public int AppId;

    public CESEnum_SmState State;

    public CESType_Sm()
    {
        SmId = 0;
        // Starts at -1, while SmId starts at 0.
        SmId_0 = -1;
        MobilePhone = "";
        SmText = "";

        // A new message starts in the wait state, and both subclasses inherit that.
        State = CESEnum_SmState.smwait;
    }

    internal override void RefreshByDB_() { }

    /// <summary>
    /// The base version adds no attributes, so a row exported for a plain CESType_Sm stays empty.
    /// </summary>
    public virtual void ToXml( ref XmlElement elem)
    {
    }

    public virtual string GetSm()
    {
        return "";
    }
}

public class CESType_SmSend : CESType_Sm
{
    public CESEnum_SmType SmType;
    public int UserId;
    public string UserName;
    public int Pri;
    public string RelaId;
    public DateTime SendTime;
    public int ErrCount;
    public string ErrDesc;

    public CESType_SmSend()
    {
        SmType = CESEnum_SmType.smDm;
        UserName = "";
        RelaId = "";
        SendTime = DateTime.MinValue;
        ErrDesc = "";
    }

    public override void ToXml(ref XmlElement elem)
    {
        elem.SetAttribute(ResourceExternal.Name(40204), SmId.ToString());//"SMID"
        elem.SetAttribute(ResourceExternal.Name(40216), CreTime.ToString());
        elem.SetAttribute(ResourceExternal.Name(40234), UserName);
        elem.SetAttribute(ResourceExternal.Name(40254), MobilePhone);
        elem.SetAttribute(ResourceExternal.Name(40280), SmText);
        // SendTime is written only once the message has finished, either failed or succeeded.
        if (State == CESEnum_SmState.smFail || State == CESEnum_SmState.smSucc)
        {
            elem.SetAttribute(ResourceExternal.Name(40296), SendTime.ToString());
        }
        // An error description appears only for failed messages.
        if (State == CESEnum_SmState.smFail)
        {
            elem.SetAttribute(ResourceExternal.Name(40316), ErrDesc);
        }
    }

    public override string ToString()
    {
        // The format string and the number of arguments depend on the state: seven values for a
        // failure, six for a success, five for a message still waiting.
        if (State == CESEnum_SmState.smFail)
            return string.Format(ResourceExternal.Name(40334), SmId.ToString(), CreTime.ToString(), UserName, MobilePhone,
                        SmText, SendTime.ToString(), ErrDesc);
        else if (State == CESEnum_SmState.smSucc)
            return string.Format(ResourceExternal.Name(40392), SmId.ToString(), CreTime.ToString(), UserName, MobilePhone,
                        SmText, SendTime.ToString());
        else if (State == CESEnum_SmState.smwait)
            return string.Format(ResourceExternal.Name(40442), SmId.ToString(), CreTime.ToString(), UserName, MobilePhone,
                        SmText);
        // Any other state falls back to the base ToString.
        return base.ToString();
    }
}

public class CESType_SmRecv : CESType_Sm
{
    public string Pdu;
    public string RecvTime;
    public int CmdId;
    public DateTime GetTime;

    public CESType_SmRecv()
    {
        Pdu = "";
        RecvTime = "";
        GetTime = DateTime.MinValue;
    }

    public override void ToXml(ref XmlElement elem)
    {
        elem.SetAttribute(ResourceExternal.Name(40484), SmId.ToString());//"SMID"
        elem.SetAttribute(ResourceExternal.Name(40496), RecvTime.ToString());
        elem.SetAttribute(ResourceExternal.Name(40516), MobilePhone);
        elem.SetAttribute(ResourceExternal.Name(40542), SmText);
        elem.SetAttribute(ResourceExternal.Name(40558), SmText);
        // The state is written as its numeric enum value, while ToString below uses the enum name.
        elem.SetAttribute(ResourceExternal.Name(40574), ((int)State).ToString());
    }

    public override string ToString()
    {
        return string.Format(ResourceExternal.Name(40588), SmId.ToString(), RecvTime.ToString(), MobilePhone, SmText,
                    State.ToString());
    }
}
    
public class CESType_Sms : BOList<CESType_Sm>
{
    /// <summary>
    /// Appends one row element per item to records, in list order, and each item fills its own row.
    /// </summary>
    public void ExportToGrid(XmlElement records, XmlDocument doc)
    {
        XmlElement rowNode;
        for (int i = 0; i < Count; i++)
        {
            rowNode = doc.CreateElement(ResourceExternal.Name(40630));//"row"
            Item(i).ToXml(ref rowNode);
            records.AppendChild(rowNode);
        }
    }

    public void ExportToTxt(string fileName)
    {
        FileStream stream = null;
        StreamWriter writer = null;
        try
        {
            // An empty list returns before the file is opened, so no file is created or truncated.
            if (Count == 0)
                return;
            StringBuilder outBuf = new StringBuilder();
            // Only the first item's state chooses the header, so a list that mixes states gets a
            // header matching its first entry. A state outside these four adds no header text, and
            // only the newline below is written before the rows.
            if (Item(0).State == CESEnum_SmState.smwait)
            {
                outBuf.Append(ResourceExternal.Name(40646));
                outBuf.Append(ResourceExternal.Name(55308) + ResourceExternal.Name(40660));
                outBuf.Append(ResourceExternal.Name(55309) + ResourceExternal.Name(40666));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55310) + ResourceExternal.Name(40672));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55311) + ResourceExternal.Name(40678));//"\r\n"
            }
            else if (Item(0).State == CESEnum_SmState.smSucc)
            {
                outBuf.Append(ResourceExternal.Name(40684));
                outBuf.Append(ResourceExternal.Name(55308) + ResourceExternal.Name(40698));
                outBuf.Append(ResourceExternal.Name(55309) + ResourceExternal.Name(40704));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55310) + ResourceExternal.Name(40710));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55311) + ResourceExternal.Name(40716));//"\r\n"
                // Success and failure headers each add one more column than the wait header,
                // matching the extra SendTime argument in CESType_SmSend.ToString.
                outBuf.Append(ResourceExternal.Name(55119) + ResourceExternal.Name(40722));
            }
            else if (Item(0).State == CESEnum_SmState.smFail)
            {
                outBuf.Append(ResourceExternal.Name(40728));
                outBuf.Append(ResourceExternal.Name(55308) + ResourceExternal.Name(40742));
                outBuf.Append(ResourceExternal.Name(55309) + ResourceExternal.Name(40748));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55310) + ResourceExternal.Name(40754));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55311) + ResourceExternal.Name(40760));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55120) + ResourceExternal.Name(40766));
            }
            else if (Item(0).State == CESEnum_SmState.smRecv)
            {
                outBuf.Append(ResourceExternal.Name(40772));
                outBuf.Append(ResourceExternal.Name(55211) + ResourceExternal.Name(40786));
                outBuf.Append(ResourceExternal.Name(55212) + ResourceExternal.Name(40792));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55311) + ResourceExternal.Name(40798));//"\r\n"
                outBuf.Append(ResourceExternal.Name(55213) + ResourceExternal.Name(40804));//"\r\n"
            }
            outBuf.Append(Environment.NewLine);
            // FileMode.Create overwrites an existing file. FileShare.None keeps other handles off
            // the file until it is closed.
            stream = File.Open(fileName, FileMode.Create, FileAccess.Write, FileShare.None);
            writer = new StreamWriter(stream);
            for (int j = 0; j < Count; j++)
            {
                // Every line is built in memory first and written in a single Write call, so
                // memory use grows with the list.
                outBuf.Append(Item(j).ToString() + Environment.NewLine);
            }
            writer.Write(outBuf.ToString());
            writer.Close();
            stream.Close();
        }
        catch (Exception e)
        {
            // On any failure the writer and stream are closed if they were created, and the
            // exception is passed on to the caller.
            if (writer != null)
                writer.Close();
            if (stream != null)
                stream.Close();
            throw e;
        }
    }
}
