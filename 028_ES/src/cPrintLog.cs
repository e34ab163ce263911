using System;

/// <summary>
/// A print of a case (ES_PrintLog, cRepCaseRepo.GetPrintLog): PrtName is the workflow step it was printed at. The
/// printer, page, print type and error are not recorded by this version's print (cRepCaseRepo.setPrintTime) and stay empty.
/// </summary>
public class cPrintLog
{
    public int PrtId;
    public string PrtName = "";
    public string Printer = "";
    public int PrnIndex;
    public string PrnType = "";
    public DateTime PrnTime;
    public string PrintErrContent = "";
}
