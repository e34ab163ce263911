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
