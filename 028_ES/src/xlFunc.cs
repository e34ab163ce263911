/*
 * Converts between spreadsheet cell addresses such as "B3" or "$A$1:C5" and numeric row and column
 * indexes. Columns are counted from 1 in a base-26 letter scheme where A is 1 and Z is 26. Parse
 * failures are reported through the shared static errMsg, which each parse call resets. Its text
 * therefore belongs to the most recent call only.
 */
using System;

public static class xlFunc
{
    /// <summary>
    /// Upper row limit used when parsing addresses.
    /// </summary>
    public static int MaxRow = 1048576;
    public static int MaxCol = 65535;
    public static string XlVersion = "";
    public static string errMsg = "";

    //! ---------------------------------------------------------
    //! FUNC: 將儲存格地址轉為 [ row ] 及 [ col ] 值.
    //! ---------------------------------------------------------
    public static bool rngBound( string rng, ref int r1, ref int c1, ref int r2, ref int c2)
    {
        errMsg = "";
        string s1 = "";
        string s2 = "";
        // Without a ':' the single cell serves as both corners, so "B2" gives r1=r2=2 and c1=c2=2.
        int i = rng.IndexOf(':');
        if (i >= 0)
        {
            s1 = rng.Substring(0, i);
            s2 = rng.Substring(i + 1);
        }
        else
        {
            s1 = rng;
            s2 = s1;
        }

        if ( ! cellRowCol(s1, ref r1, ref c1) )
            return false;
                        
        if ( ! cellRowCol(s2, ref r2, ref c2) )
            return false;

        // Swaps corners so the results are always top-left to bottom-right. For example, "C5:A1"
        // yields r1=1, c1=1, r2=5, c2=3.
        int tmp = 0;
        if ( r1> r2 )
        {
            tmp = r1;
            r1 = r2;
            r2 = tmp;
        }
        if ( c1 > c2 )
        {
            tmp = c1;
            c1 = c2;
            c2 = tmp;
        }
        return true;
}

    /// <summary>
    /// The form VeltaVia's case book and facade call: the error, if any, in errMsg.
    /// </summary>
    public static bool rngBound(string rng, ref int r1, ref int c1, ref int r2, ref int c2, ref string errMsg)
    {
        // Copies the shared message out after the call, so callers need not read the static field.
        bool ok = rngBound(rng, ref r1, ref c1, ref r2, ref c2);
        errMsg = xlFunc.errMsg;
        return ok;
    }

    static bool cellRowCol(string cell, ref int r, ref int c)
    {
        errMsg = "";
        // Absolute markers are ignored, so "$B$3" parses like "B3".
        string celL = cell.Replace("$", "");
        if (celL.Length == 0)
        {
            errMsg = ResourceExternal.ErrMsg(ResourceExternal.MsgID.Invalid_CellRng, cell);
            return false;
        }

        string colChar = "";
        string rowChar = "";

        // Every character before the first digit is taken as column text, and the remainder is
        // taken as the row.
        for (int i = 0; i < celL.Length; i++)
        {
            char chx = celL[i];
            
            if (chx >= '0' && chx <= '9')
            {
                rowChar = celL.Substring(i);
                break;
            }
            else
            {
                colChar = colChar + chx;
            }
        }

        // Fails when no digits follow the letters, as in "AB".
        if (!int.TryParse(rowChar, out r))
        {
            errMsg = ResourceExternal.LoadResString(ResourceExternal.MsgID.Invalid_CellRow, "");
            return false;
        }
        if (r > MaxRow)
        {
            errMsg = ResourceExternal.ErrMsg(ResourceExternal.MsgID.BadRowSum, "1~" + MaxRow);
            return false;
        }


        c = cellCol(colChar);

        return true;
    }

    static int cellCol(string cel)
    {
        string cl = cel.Replace("$", "");

        char chDt;
        int col = 0;
        int chOfst = 65;
        for (int i = 0; i < cl.Length; i++)
        {
            chDt = cl[i];

            // Each character counts as its code minus 'A' plus one, so "AB" gives 1*26+2 = 28.
            col = col * 26 + (chDt - chOfst + 1);

        }

        return col;
    }


    //! ---------------------------------------------------------
    //! FUNC: 將 [ row ] 及 [ col ] 值轉為儲存格地址.
    //! ---------------------------------------------------------
    public static string CellCombiner(int rn, int cn)
    {
        // Column letters followed by the row, so (3, 28) gives "AB3".
        return cellR1C1(cn) + rn.ToString();
    }

    static string cellR1C1(int colsum)
    {
        string rSum = "";

        int chOfst = 65;
        int acum = 0;
        int remd = 0;
        int cdiv = 0;

        acum = colsum;
        cdiv = acum;
        while (cdiv > 26)
        {
            remd = cdiv % 26;
            // A remainder of 0 stands for 'Z'. For 52, remd becomes 26 and cdiv becomes 1, giving
            // "AZ". For 28, the result is "AB".
            if (remd == 0)
                remd = 26;

            cdiv = (cdiv - remd) / 26;

            rSum = (char)(chOfst + remd - 1) + rSum;
        }

        rSum = (char)(chOfst + cdiv - 1) + rSum;

        return rSum;
    }


    public static string RngAddress(int r1, int c1, int r2 = 0, int c2 = 0)
    {
        // A zero second corner, which is the default, or one equal to the first corner gives a
        // single-cell address.
        if ((r1 == r2 && c1 == c2) || r2 == 0 || c2 == 0)
        {
            return CellCombiner(r1, c1);
        }
        else
            return CellCombiner(r1, c1) + ":" + CellCombiner(r2, c2);
    }
}
