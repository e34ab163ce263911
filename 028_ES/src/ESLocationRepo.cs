using System.Collections.Generic;
using CLDBCommon;

/// <summary>A place recorded for a location field of a case: its name, address and coordinates.</summary>
public class ESLocation
{
    public string Name = "";
    public string Address = "";
    public double Latitude;
    public double Longitude;
    public double RealLatitude;
    public double RealLongitude;
    public int RtfId;
    public int RowIndex;
}

/// <summary>The locations of cases (ES_CaseLocation), one per case, field and row.</summary>
public class ESLocationRepo : BOSet
{
    public ESLocationRepo()
    {
        Init_();
    }

    protected override void Init_()
    {
        this.SetMainTable("ES_CaseLocation", "", "", "", "", "");
    }

    /// <summary>Records x as the location of field rtfId in row rowIndex of case rcId, replacing the one stored there.</summary>
    public void SaveCaseLocation(ESLocation x, string rcId, int rtfId, int rowIndex)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        ps.SetInt(1, "RtfId", rtfId);
        ps.SetInt(2, "RowIndex", rowIndex);
        string sql = "delete from ES_CaseLocation where RcId=? and RtfId=? and RowIndex=?";
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
        ps.SetText(3, "Name", x.Name);
        ps.SetText(4, "Address", x.Address);
        ps.SetDouble(5, "Latitude", x.Latitude);
        ps.SetDouble(6, "Longitude", x.Longitude);
        ps.SetDouble(7, "RealLatitude", x.RealLatitude);
        ps.SetDouble(8, "RealLongitude", x.RealLongitude);
        sql = "insert into ES_CaseLocation (RcId,RtfId,RowIndex,Name,Address,Latitude,Longitude,RealLatitude,RealLongitude) values (?,?,?,?,?,?,?,?,?)";
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>
    /// The location recorded for field rtfId in row rowIndex of case rcId; where none is recorded, one that holds only
    /// the cell's address text, with no coordinates yet.
    /// </summary>
    public ESLocation GetLocation(string rcId, int rtfId, int rowIndex, string address)
    {
        foreach (ESLocation x in GetLocations(rcId))
            if (x.RtfId == rtfId && x.RowIndex == rowIndex) return x;
        return new ESLocation { RtfId = rtfId, RowIndex = rowIndex, Address = address ?? "" };
    }

    /// <summary>The locations recorded for case rcId, each with the field and row it belongs to.</summary>
    public List<ESLocation> GetLocations(string rcId)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        return ReadLocations("select RtfId,RowIndex,Name,Address,Latitude,Longitude,RealLatitude,RealLongitude,RcId from ES_CaseLocation where RcId=? order by RtfId,RowIndex", ps, null);
    }

    /// <summary>The locations of field rtfId in the cases rcIds (a comma list), keyed by case id; a case's first row where it has several.</summary>
    public Dictionary<string, ESLocation> GetLocations(string rcIds, int rtfId)
    {
        var byCase = new Dictionary<string, ESLocation>();
        if (string.IsNullOrEmpty(rcIds)) return byCase;
        cESParams ps = new cESParams();
        ps.SetInt(0, "RtfId", rtfId);
        string[] ids = rcIds.Split(',');
        for (int i = 0; i < ids.Length; i++) ps.SetText(i + 1, "RcId" + i, ids[i]);
        string marks = string.Join(",", System.Linq.Enumerable.Repeat("?", ids.Length));
        ReadLocations("select RtfId,RowIndex,Name,Address,Latitude,Longitude,RealLatitude,RealLongitude,RcId from ES_CaseLocation where RtfId=? and RcId in (" + marks + ") order by RowIndex", ps, byCase);
        return byCase;
    }

    private List<ESLocation> ReadLocations(string sql, cESParams ps, Dictionary<string, ESLocation> byCase)
    {
        var list = new List<ESLocation>();
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        for (; !rs.eof; rs.MoveNext())
        {
            var x = new ESLocation();
            x.RtfId = rs.get_fieldsInt("RtfId");
            x.RowIndex = rs.get_fieldsInt("RowIndex");
            x.Name = rs.get_fieldsText("Name");
            x.Address = rs.get_fieldsText("Address");
            x.Latitude = rs.get_fieldsDouble("Latitude");
            x.Longitude = rs.get_fieldsDouble("Longitude");
            x.RealLatitude = rs.get_fieldsDouble("RealLatitude");
            x.RealLongitude = rs.get_fieldsDouble("RealLongitude");
            list.Add(x);
            string rcId = rs.get_fieldsText("RcId");
            if (byCase != null && !byCase.ContainsKey(rcId)) byCase.Add(rcId, x);
        }
        rs.Close();
        return list;
    }
}
