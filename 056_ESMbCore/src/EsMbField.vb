' Holds per-field settings of an rtf table. EsMbField is a plain record keyed by rtfId through
' IBoHasKey. EsMbFields loads fields for one table id from a shared recordset and inserts them
' into ES_MbRTFS. GetAll creates and registers each field through NewField and then has
' SetFieldFromRs fill it.
Imports ESSaveToStr
Imports ESGroupPara
Public Class EsMbField
	Implements IBoHasKey
	Public rtfId As Integer
	Public name As String
	Public title As String
	Public sortNo As Integer
	Public ifHasExcelFunc As Integer
	Public r As Integer
	Public w As Integer
	Public hidden As Boolean

	''' <summary>
	''' Exposes rtfId as the key that IBoHasKey requires.
	''' </summary>
	Public ReadOnly Property Key As Object Implements IBoHasKey.Key
		Get
			Return rtfId
		End Get
	End Property
End Class

Public Class EsMbFields
	Inherits Bos(Of EsMbField)

    Sub New()
        MyBase.New(True, False)
    End Sub
    Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, True, False)
    End Sub

	''' <summary>
	''' rs may hold rows of several tables, and only rows whose RttId equals rttId become fields.
	''' After the scan it is rewound with MoveFirst so the same recordset can be passed again for
	''' another table id. An empty recordset returns at once without rewinding. Errors use code
	''' 20800.
	''' </summary>
	Public Function GetAll(rttId As Integer, rs As CLDBCommon.IESRecordset) As Boolean
		Try
			Me.Clear() : If rs.eof Then Return True
			Dim f As EsMbField = Nothing
			While Not rs.eof
				If rs.fieldsInt("RttId", 0) = rttId Then
					f = NewField(rs.fieldsInt("RtfId", 0))
					SetFieldFromRs(f, rs)
				End If : rs.MoveNext()
			End While : rs.MoveFirst()
			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
		m_err.SetError(20800, ex.Message, "")
		End Try
		Return False
	End Function

	''' <summary>
	''' Inserts into ES_MbRTFS through the caller's accessor and does not commit. RttId comes from
	''' the argument, and name and hidden are not written. Other exceptions use code 20801.
	''' </summary>
	Public Function Save(dba As CLDBCommon.IDBAccessor, rttId As Integer) As Boolean
		Try
			m_err.Reset()
			Dim i As Integer, n As Integer = Me.Count, args As New CLDBCommon.cESParams()
			For i = 0 To n - 1
				Dim f = Me(i) : Dim j As Integer = -1
				With args
					j += 1 : .SetInt(j, "RttId", rttId, False, Nothing)
					j += 1 : .SetInt(j, "RtfId", f.rtfId, False, Nothing)
					j += 1 : .SetText(j, "Title", f.title, False, False, Nothing)
					j += 1 : .SetInt(j, "SortNo", f.sortNo, False, Nothing)
					j += 1 : .SetInt(j, "IfHasExcelFunc", f.ifHasExcelFunc, False, Nothing)
					j += 1 : .SetInt(j, "R", f.r, False, Nothing)
					j += 1 : .SetInt(j, "W", f.w, False, Nothing)
				End With
			Next
			Dim lngRet As Nullable(Of Integer)
			If Not dba.InsertTable("ES_MbRTFS", args, Nothing, Nothing, lngRet) Then
				m_err.CheckExecIsOk(dba, "") : Return False
			Else
				Return True
			End If
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(20801, ex.Message, "")
		End Try
		Return False
	End Function
	''' <summary>
	''' Sets only the id and adds the field before returning it, so callers fill the rest on the
	''' instance already in the collection.
	''' </summary>
	Public Function NewField(rtfId As Integer) As EsMbField
		Dim f As New EsMbField : f.rtfId = rtfId : Me.Add(f) : Return f
	End Function
	Private Sub SetFieldFromRs(f As EsMbField, rs As CLDBCommon.IESRecordset)
		With f
			.name = rs.fieldsText("FldName", "")
			.title = rs.fieldsText("Title", "")
			.sortNo = rs.fieldsInt("SortNo", 0)
			.ifHasExcelFunc = rs.fieldsInt("IfHasExcelFunc", 0)
			.r = rs.fieldsInt("R", 0)
			.w = rs.fieldsInt("W", 0)
			' Hidden is True only when the column equals 1; any other value gives False.
			.hidden = rs.fieldsInt("Hidden", 0) = 1
		End With
	End Sub
End Class
