' Before a case workbook is saved, these routines copy the cell formatting of special fields into
' case_format and bring the case_pic and case_link tables into line with the pictures and
' hyperlinks now in the workbook. Pictures and links use a mark-and-sweep on the state column. All
' rows of the case key go to 0, and rows still found in the sheet are raised to 1. Cells of rows
' left at 0 are cleared in the sheet, those rows are deleted, and the survivors are reset to 0.
' GetRnCn_ and GetVal apply the same table-style rules to locate a cell within its field, and
' MapPath_ splits a path into a file name and an extension, resolving relative paths against the
' case working directory.
Imports CLDBCommon
Imports System.Text
Imports System.Text.RegularExpressions
Partial Friend Class XlCaseBook
    Inherits XlBook


  ''' <summary>
  ''' Returns True when there is nothing to do or the work finished; on an exception the error is
  ''' recorded in m_err and the function returns False, the Boolean default.
  ''' </summary>
  Friend Function PreSave_getFormat() As Boolean
    If Not m_bHasSpecialFld Then
      Return True
    End If
    Dim oFlds() As String = Nothing
    Dim oParams As cESParams = New cESParams
    Dim fld As XlField = Nothing
    Dim oTab As XlTable = Nothing
    Dim ii As Integer, jj As Integer, cellCount As Integer, rowCount As Integer
    Dim oValues As Object = Nothing
    Try
      Dim oDelParams As cESParams
      oDelParams = New cESParams
      oDelParams.SetText(0, "kk", m_sKk)
      ' Existing format rows for this case key are removed first, so the insert below replaces
      ' them rather than adding to them.
      m_oDbaLocal.DeleteTable("case_format", oDelParams)

      oFlds = Split(m_sSpecialFlds, ",")
      rowCount = UBound(oFlds)
      For ii = 0 To rowCount
        ' m_sSpecialFlds is a comma-separated list of field ids; ids with no matching field are
        ' skipped, and a non-numeric entry makes CInt throw, which ends the whole method in the
        ' Catch.
        fld = m_oXlTabs.GetFld(CInt(oFlds(ii)))
        If fld Is Nothing Then
          Continue For
        End If
        oTab = fld.Parent
        cellCount = 0
        oValues = New Object(2, 0) {}
        m_oOperator.getFont(oTab.Style, oTab.SheetId, fld.Rng.r1, fld.Rng.r2, fld.Rng.c1, fld.Rng.c2, oValues, cellCount)
        For jj = 0 To cellCount - 1
          oParams.SetText(0, "kk", m_sKk)
          ' getFont reports cellCount cells found in the field's range on its sheet and fills
          ' oValues with row, column and format data per cell, read here from second index jj + 1.
          oParams.SetInt(1, "r", oValues(0, jj + 1))
          oParams.SetInt(2, "c", oValues(1, jj + 1))
          oParams.SetInt(3, "sh", oTab.SheetId)
          oParams.SetInt(4, "rtfId", fld.fldId)
          oParams.SetText(5, "data", oValues(2, jj + 1))
        Next
      Next

      If oParams.count > 0 Then
        m_oDbaLocal.InsertTable("case_format", oParams)
      End If
      Return True
    Catch ex As Exception
      m_err.SetError(ex)
    Finally
      oTab = Nothing : fld = Nothing
    End Try
  End Function
  Friend Function PreSave_GetPics() As Boolean
    If Not m_bHasPicFld Then
      Return True
    End If
    Dim varPics(3, 0) As Object
    Try
      Dim oParams As cESParams = New cESParams
      Dim oParamsTemp As cESParams
      Dim ii As Integer, PicNums As Integer
      Dim oRst As IESRecordset
      oParams.SetText(0, "kk", m_sKk)
      ' Mark step: every picture row of this case starts at state 0, and only rows still matched
      ' in the workbook below are raised to 1.
      m_oDbaLocal.ExecSql("update case_pic set state=0 where kk=? ", oParams)
      ' GetPics returns PicNums pictures, with sheet, name, row and column in rows 0 to 3 of
      ' varPics.
      m_oOperator.GetPics(varPics, PicNums)
      Dim sSQL As String
      oParamsTemp = New cESParams
      ' A row matches only when sheet, name and cell are all unchanged, so a moved or renamed
      ' picture stays at state 0; r and c are rewritten with the same values they were matched on.
      sSQL = "update case_pic set state=1,r=?,c=? where kk=? and sh=? and name=? and r = ? and c = ?"
      For ii = 0 To PicNums - 1
        oParamsTemp.SetInt(0, "r", varPics(2, ii))
        oParamsTemp.SetInt(1, "c", varPics(3, ii))
        oParamsTemp.SetText(2, "kk", m_sKk)
        oParamsTemp.SetInt(3, "sh", varPics(0, ii))
        oParamsTemp.SetText(4, "name", varPics(1, ii))
        oParamsTemp.SetInt(5, "r", varPics(2, ii))
        oParamsTemp.SetInt(6, "c", varPics(3, ii))
      Next
      m_oDbaLocal.ExecSql(sSQL, oParamsTemp)

      sSQL = "select p.name,p.rtfId,rf.rttid,p.r,p.c,p.sh from case_pic p,es_v_rtfs rf where p.state=0 and p.kk=? and p.rtfId=rf.rtfId order by rf.rttid,p.rtfId"
      oRst = m_oDbaLocal.ExecQuery(sSQL, oParams)
      Using oRst
        Do While Not oRst.eof
          ' Rows left at 0 are pictures no longer in the workbook, and their cell is cleared; rows
          ' whose sheet, row or column is 0 are skipped.
          If oRst.fields(5, 0) <> 0 And oRst.fields(3, 0) <> 0 And oRst.fields(4, 0) <> 0 Then
            m_oOperator.ClearRngVal(CInt(oRst.fields(5)), CInt(oRst.fields(3)), CInt(oRst.fields(3)), CInt(oRst.fields(4)), CInt(oRst.fields(4)), False, False, True, "", False, False, True)
          End If
          oRst.MoveNext()
        Loop
      End Using

      ' Sweep: delete the unmatched rows, then reset the survivors to 0 so the next save starts
      ' from the same state.
      m_oDbaLocal.ExecSql("delete from case_pic where state=0 and kk=? ", oParams)
      m_oDbaLocal.ExecSql("update case_pic set state=0 where kk=? ", oParams)
      Return True
    Catch ex As Exception
      m_err.SetError(ex)
    Finally

    End Try
  End Function
  Friend Function PreSave_GetLinks() As Boolean
    If Not m_bHasLinkFld Then
      Return True
    End If
    Dim varLinks(4, 0) As Object
    Try
      Dim oParams As cESParams
      Dim ii As Integer, LinkNums As Integer, sh As Integer, lr As Integer, lc As Integer, rn As Integer, cn As Integer, fldId As Integer
      Dim oRst As IESRecordset
      Dim sSQL As String

      oParams = New cESParams
      oParams.SetText(0, "kk", m_sKk)
      m_oDbaLocal.ExecSql("update case_link set state=0 where kk=? ", oParams)
      m_oOperator.GetLinks(varLinks, LinkNums)
      Dim fld As XlField = Nothing
      Dim iFldStyle As CESEnum_TabStyle
      For ii = 0 To LinkNums - 1
        sh = varLinks(0, ii)
        lr = varLinks(2, ii)
        lc = varLinks(3, ii)
        ' A link is ignored when it lies outside any field, in a field that is not a hyperlink
        ' field, or in a field the user has no right to fill, so its row stays at 0 and is removed
        ' below; fldsHasAuth of "*" grants every field.
        If Not CheckCellInFld(sh, lr, lc, lr, lc, fld, iFldStyle, Nothing, False, False, Nothing) Then Continue For
        fldId = fld.fldId
        '20080305(只有超链接指定活动字段)
        If fld.BaseType <> CESEnum_BaseType.fld_hyperlink Then Continue For
        '20080305(权限处理)
        If m_oFillProp.fldsHasAuth <> "*" Then
          If Not PubFunc.ItemExists(fldId, m_oFillProp.fldsHasAuth, ",") Then Continue For
        End If
        GetRnCn_(fld, iFldStyle, lr, lc, rn, cn)
        Dim oLinkParams As New cESParams
        oLinkParams.SetText(0, "display", Convert.ToString(varLinks(4, ii)))
        oLinkParams.SetText(1, "name", Convert.ToString(varLinks(1, ii)))
        oLinkParams.SetInt(2, "rn", rn)
        oLinkParams.SetInt(3, "cn", cn)
        oLinkParams.SetText(4, "kk", m_sKk)
        oLinkParams.SetInt(5, "rtfId", fldId)
        oLinkParams.SetInt(6, "r", lr)
        oLinkParams.SetInt(7, "c", lc)
        ' The state = 0 condition means a row is matched at most once per save.
        sSQL = "update case_link set display = ?,name = ?,state = 1,rn = ?,cn = ? where kk = ? and rtfId = ? and state = 0 and r = ? and c = ?"
        m_oDbaLocal.ExecSql(sSQL, oLinkParams)
      Next
      '处理前一版本未指定过，但在本次进行了粘帖的情况
      If Not IsNew AndAlso m_oFillProp.fldsHasAuth <> "*" Then
        ' For an existing case with limited rights, rows of fields outside fldsHasAuth that were
        ' not matched above survive if their cell still lies in a hyperlink field; their name is
        ' rebuilt as sheet:cell.
        sSQL = "select p.rtfId as rtfId,rf.rttid as rttId, p.sh as sh, p.r as r,p.c as c "
        sSQL = sSQL & "from case_link p,es_v_rtfs rf "
        ' fldsHasAuth is placed into the SQL text as the list of the not in clause, so it must be
        ' a comma-separated id list.
        sSQL = sSQL & "where p.kk=? and p.state = 0  and p.rtfId=rf.rtfId and p.rtfId not in (" & m_oFillProp.fldsHasAuth & ")"
        oRst = m_oDbaLocal.ExecQuery(sSQL, oParams)
        Using oRst
          If Not oRst.eof Then
            Dim sName As String, rttId As Long
            Do While Not oRst.eof
              fldId = oRst.fields("rtfId", 0)
              rttId = oRst.fields("rttId", 0)
              sh = oRst.fields("sh", 0)
              lr = oRst.fields("r", 0)
              lc = oRst.fields("c", 0)
              If CheckCellInFld(sh, lr, lc, lr, lc, fld, iFldStyle, Nothing, False, False, Nothing) Then
                fldId = fld.fldId
                '20080305(只有超链接指定活动字段)
                If fld.BaseType = CESEnum_BaseType.fld_hyperlink Then
                  GetRnCn_(fld, iFldStyle, lr, lc, rn, cn)
                  sName = sh & ":" & XlFunc.CellCombiner(lr, lc)
                  sSQL = "update case_link set state = 1, name='" & sName & "', rn = " & rn & ", cn = " & cn & " where kk = ? and rtfId = " & fldId & " and state = 0 and r = " & lr & " and c = " & lc
                  m_oDbaLocal.ExecSql(sSQL, oParams)
                End If
              End If
              oRst.MoveNext()
            Loop
          End If

        End Using
      End If

      '20080307(对未指定活动字段，且没有真正插入文件的超链接，在保存时清除掉)
      sSQL = "select p.display,p.rtfId,rf.rttid,p.r,p.c,p.sh from case_link p,es_v_rtfs rf where p.state=0 and p.kk=? and p.rtfId=rf.rtfId order by rf.rttid,p.rtfId"
      oRst = m_oDbaLocal.ExecQuery(sSQL, oParams)
      Using oRst
        Do While Not oRst.eof
          '和select中字段返回类型匹配
          If oRst.fields(5, 0) <> 0 And oRst.fields(3, 0) <> 0 And oRst.fields(4, 0) <> 0 Then
            m_oOperator.setRngVal_1("", oRst.fields(5), oRst.fields(3), oRst.fields(4), 7, False, False, False, False, False)
          End If

          oRst.MoveNext()
        Loop
      End Using

      m_oDbaLocal.ExecSql("delete from case_link where state=0 and kk=? ", oParams)
      m_oDbaLocal.ExecSql("update case_link set state=0 where kk=? ", oParams)
      Return True
    Catch ex As Exception
      m_err.SetError(ex)
    Finally

    End Try
  End Function
  Private Sub MapPath_(ByRef path As String, Optional ByRef fileType As String = "", Optional ByRef fileName As String = "")
    Dim iPos As Integer, iPos1 As Integer, iPos2 As Integer
    If String.IsNullOrEmpty(path) Then
      Exit Sub
    End If
    ' Any path containing "http:", "https:", "ftp:" or "mailto:" in any case is treated as a URL
    ' and left unchanged.
    If InStr(LCase(path), "http:") > 0 Or InStr(LCase(path), "https:") > 0 Or InStr(LCase(path), "ftp:") > 0 Or InStr(LCase(path), "mailto:") > 0 Then
      fileName = path
      fileType = "@URL"
    Else
      Dim relDir As String = "", wkDir As String
      fileName = ""
      ' The last backslash takes priority over any slash, and the separator found becomes relDir,
      ' which is used both to spot parent steps and to rewrite the path.
      iPos1 = InStrRev(path, "\")
      iPos2 = InStrRev(path, "/")
      If iPos1 = 0 And iPos2 = 0 Then
        fileName = path
      ElseIf iPos1 <> 0 Then
        fileName = Mid(path, iPos1 + 1)
        relDir = "\"
      ElseIf iPos2 <> 0 Then
        fileName = Mid(path, iPos2 + 1)
        relDir = "/"
      Else
        fileName = Mid(path, iPos1 + 1)
        relDir = "\"
      End If
      wkDir = DBHelper.GetKKWkDir(g_newConnState, "")
      iPos = InStr(1, path, ".." & relDir)
      If iPos > 0 Then
        Do While iPos > 0
          iPos1 = InStrRev(wkDir, "\")
          If iPos1 > 0 Then wkDir = Mid(wkDir, 1, iPos1 - 1)
          ' Mid from iPos + 3 drops the parent step and everything before it, and each step also
          ' removes the last folder of wkDir; wkDir C:\a\b with path ..\x\y.doc gives
          ' C:\a\x\y.doc.
          path = Mid(path, iPos + 3)
          iPos = InStr(1, path, ".." & relDir)
        Loop
        path = wkDir & "\" & Replace(path, relDir, "\")
      ElseIf relDir = "" Then
        path = wkDir & "\" & path
      End If
      If InStrRev(fileName, ".") > 0 Then
        ' fileType keeps the dot, so y.doc gives .doc, and a name without a dot gives an empty
        ' type.
        fileType = Mid(fileName, InStrRev(fileName, "."))
      Else
        fileType = ""
      End If
    End If
  End Sub
  ''' <summary>
  ''' rn and cn are 1-based positions of the cell within field f, and both stay 0 for an unlisted
  ''' style. A vertical table has one record, so rn is 1; column style counts rows, so r1 = 5 and lr
  ''' = 7 give rn 3; row style counts columns; grid sets both.
  ''' </summary>
  Private Sub GetRnCn_(ByRef f As XlField, ByVal style As CESEnum_TabStyle, ByVal lr As Integer, ByVal lc As Integer, ByRef rn As Integer, ByRef cn As Integer)
    rn = 0 : cn = 0
    If style = CESEnum_TabStyle.TabStyle_Vert Then
      rn = 1
    ElseIf style = CESEnum_TabStyle.TabStyle_Col Then
      rn = lr - f.Rng.r1 + 1
    ElseIf style = CESEnum_TabStyle.TabStyle_Row Then
      rn = lc - f.Rng.c1 + 1
    ElseIf style = CESEnum_TabStyle.TabStyle_Grid Then
      rn = lr - f.Rng.r1 + 1
      cn = lc - f.Rng.c1 + 1
    End If
  End Sub
  ''' <summary>
  ''' Vertical style reads the field's whole range; otherwise one cell is read, with column style
  ''' pinning the column to the field's first column and row style pinning the row to its first row.
  ''' Grid or any other style uses r and c as given. For example, column style with c1 = 3, r = 10
  ''' and c = 8 reads cell (10, 3) on the field's sheet.
  ''' </summary>
  Friend Function GetVal(ByRef f As XlField, ByVal style As CESEnum_TabStyle, ByVal r As Integer, ByVal c As Integer) As Object
    Dim GetVal_ As Object
    Dim cc As Integer, cr As Integer
    If style = CESEnum_TabStyle.TabStyle_Vert Then
      GetVal_ = GetRngVal_(f.Rng, True, False, "")
    Else
      Dim TRng As XlRng
      TRng = New XlRng
      cr = r : cc = c
      If style = CESEnum_TabStyle.TabStyle_Col Then
        cc = f.Rng.c1
      ElseIf style = CESEnum_TabStyle.TabStyle_Row Then
        cr = f.Rng.r1
      ElseIf style = CESEnum_TabStyle.TabStyle_Grid Then
      End If
      TRng.SetRng(cr, cc, cr, cc, f.Rng.sheetIdx)
      GetVal_ = GetRngVal_(TRng, True, False, "")
    End If
    Return GetVal_
  End Function
End Class
