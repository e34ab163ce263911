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

    /// <summary>The locations of field rtfId of the cases rcIds (a comma list), by case (its first row's).</summary>
    public Dictionary<string, ESLocation> GetLocations(string rcIds, int rtfId)
    {
        var r = new Dictionary<string, ESLocation>();
        if (string.IsNullOrEmpty(rcIds)) return r;
        string[] ids = rcIds.Split(',');
        cESParams ps = new cESParams();
        ps.SetInt(0, "RtfId", rtfId);
        for (int i = 0; i < ids.Length; i++) ps.SetText(i + 1, "RcId" + i, ids[i]);
        string sql = "select RcId,Name,Address,Latitude,Longitude,RealLatitude,RealLongitude from ES_CaseLocation where RtfId=? and RcId in ("
            + string.Join(",", Array.ConvertAll(ids, x => "?")) + ") order by RcId, RowIndex";
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        using (rs)
        {
            for (; !rs.eof; rs.MoveNext())
            {
                string rcId = rs.get_fieldsText("RcId");
                if (r.ContainsKey(rcId)) continue;
                r[rcId] = new ESLocation
                {
                    Name = rs.get_fieldsText("Name"), Address = rs.get_fieldsText("Address"),
                    Latitude = rs.get_fieldsDouble("Latitude"), Longitude = rs.get_fieldsDouble("Longitude"),
                    RealLatitude = rs.get_fieldsDouble("RealLatitude"), RealLongitude = rs.get_fieldsDouble("RealLongitude")
                };
            }
        }
        return r;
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
}
