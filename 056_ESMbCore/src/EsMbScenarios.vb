' Maps scenario records of the Es_MbScenario table, with their task names, to and from XML.
' EsMbScenario holds one row plus a list of task names. Its FromXml reads attributes and tasks,
' saves the row and its Es_MbScenarioLink rows, then hands the MbPages child to EsMbPages under
' the new ScenarioId. Its ToXml goes the other way, asking EsMbPages for the page XML of the
' scenario's id. EsMbScenarios loads all scenarios of one FuncId from the ES_v_MbScenario view,
' folding adjacent rows of one scenario into one object. It also wraps several scenarios in an
' MbScenarios element, or unwraps them.
Option Strict Off
Option Explicit On
Imports CLDBCommon
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESCoreLib_NF
Imports ESCoreLib_It

Public Class EsMbScenario
	Inherits Bo
	
	Private m_iScenarioId As Integer
	Private m_iFuncId As Integer
	Private m_iScenarioType As Integer
	Private m_iShowType As Integer
	Private m_iState As Integer
	
	''' <summary>
	''' Holds task names, not ids; Add resolves them to TId through ES_WfTask when saving.
	''' </summary>
	Private m_sTasks As New List(Of String)
    ''' <summary>
    ''' Filter value for the rtId column when Add looks up task ids; only FromXml sets it, so
    ''' otherwise it stays empty.
    ''' </summary>
    Private m_sRtId As String = ""
    Private m_iLayout As Integer = 0
	
	Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
		MyBase.New(connState, otherDb)
	End Sub
	
	Public Sub New(Optional ByVal ScenarioId As Integer = 0, Optional ByVal FuncId As Integer = 0, Optional ByVal ScenarioType As Integer = 0, Optional ByVal ShowType As Integer = 0, Optional ByVal State As Integer = 0)

		Init(ScenarioId, FuncId, ScenarioType, ShowType, State, "")
	End Sub
	
    Public Sub Init(Optional ByVal ScenarioId As Integer = 0, Optional ByVal FuncId As Integer = 0, Optional ByVal ScenarioType As Integer = 0, Optional ByVal ShowType As Integer = 0, Optional ByVal State As Integer = 0, Optional ByVal TaskName As String = "", Optional Layout As Integer = 0)
        m_iScenarioId = ScenarioId
        m_iFuncId = FuncId
        m_iScenarioType = ScenarioType
        m_iShowType = ShowType
        m_iState = State
        ' Empty names are not added, so a recordset row without a task adds nothing to Tasks.
        If Not String.IsNullOrEmpty(TaskName) Then
            ' Appends rather than replaces, so calling Init again on the same object accumulates
            ' tasks.
            Tasks.Add(TaskName)
        End If
        m_iLayout = Layout

        ' A nonzero id marks the object as already stored, so Save skips it; a zero id makes Save
        ' insert it and draw a new id.
        m_bExistsDb = (m_iScenarioId <> 0)
    End Sub
	
	Public Property ScenarioId() As Integer
		Get
			ScenarioId = m_iScenarioId
		End Get
		Set(ByVal Value As Integer)
			m_iScenarioId = Value
		End Set
	End Property
	
	Public Property FuncId() As Integer
		Get
			FuncId = m_iFuncId
		End Get
		Set(ByVal Value As Integer)
			m_iFuncId = Value
		End Set
	End Property
	
	Public Property ScenarioType() As Integer
		Get
			ScenarioType = m_iScenarioType
		End Get
		Set(ByVal Value As Integer)
			m_iScenarioType = Value
		End Set
	End Property
	
	Public Property ShowType() As Integer
		Get
			ShowType = m_iShowType
		End Get
		Set(ByVal Value As Integer)
			m_iShowType = Value
		End Set
	End Property
	
	Public Property State() As Integer
		Get
			State = m_iState
		End Get
		Set(ByVal Value As Integer)
			m_iState = Value
		End Set
	End Property
	
	Public Property Tasks() As List(Of String)
		Get
			Tasks = m_sTasks
		End Get
		Set(ByVal Value As List(Of String))
			m_sTasks = Value
		End Set
	End Property
	
    Public Property Layout() As Integer
        Get
            Layout = m_iLayout
        End Get
        Set(ByVal Value As Integer)
            m_iLayout = Value
        End Set
    End Property
	
	Private Function Add(ByVal dba As IDBAccessor) As Boolean
		' Only a zero id is replaced by a new system id, so an id set by the caller is inserted as
		' is.
		If m_iScenarioId = 0 Then
			m_iScenarioId = DBPub.GetSysId(m_oDba, CESEnum_SYSID.SysIdMbScenarioId)
			If Not m_err.CheckExecIsOk(DBPub) Then Return False
		End If
		
		' colsCount starts at -1 so the first increment gives index 0; the six columns take
		' indexes 0 to 5.
		Dim colsCount As Integer = -1
		Dim errParam As New CLDBCommon.CESParams
		With errParam
			colsCount = colsCount + 1: .SetInt(colsCount, "ScenarioId", m_iScenarioId)
			colsCount = colsCount + 1: .SetInt(colsCount, "FuncId", m_iFuncId)
			colsCount = colsCount + 1: .SetInt(colsCount, "ScenarioType", m_iScenarioType)
			colsCount = colsCount + 1: .SetInt(colsCount, "ShowType", m_iShowType)
			colsCount = colsCount + 1: .SetInt(colsCount, "State", m_iState)
			colsCount = colsCount + 1: .SetInt(colsCount, "Layout", m_iLayout)
		End With
		If Not dba.InsertTable("Es_MbScenario", errParam) Then
			m_err.CheckExecIsOk(dba)
			Return False
		End If
		
        ' Link rows are written only after the scenario row, so they use its final ScenarioId.
        If Tasks.Count > 0 Then
            Dim rs As IESRecordset
            Dim tasksDic As New Dictionary(Of String, Integer)
            Dim rtParams As New cESParams
            With rtParams
                .SetText(0, "rtId", m_sRtId)
                .SetInt(1, "DelFlag", 0)
            End With
            ' Looks up the non-deleted tasks whose rtId equals m_sRtId, through m_oDba rather than
            ' the dba argument.
            rs = m_oDba.SelectTable("ES_WfTask", "*", rtParams)
            While Not rs.eof
                ' Dictionary.Add throws on a repeated TName; Save's generic catch then records it
                ' as error 20900.
                tasksDic.Add(rs.fieldsText("TName", ""), rs.fieldsInt("TId", 0))
                rs.MoveNext()
            End While
            For Each task As String In Tasks
                ' Names that are not in the lookup are skipped, so an unknown task does not fail
                ' the save.
                If tasksDic.ContainsKey(task) Then
                    ' errParam is reused, so it is cleared first to drop the six scenario columns.
                    errParam.Clear()
                    With errParam
                        .SetInt(0, "ScenarioId", m_iScenarioId)
                        .SetInt(1, "TId", tasksDic.Item(task))
                    End With
                    If Not dba.InsertTable("Es_MbScenarioLink", errParam) Then
                        m_err.CheckExecIsOk(dba)
                        Return False
                    End If
                End If
            Next
        End If

        Return True
    End Function
	
	Public Function Save() As Boolean
		Try
            m_err.Reset()
			
			' An object already in the database is neither updated nor committed; Save reports
			' success at once.
			If Not m_bExistsDb Then
				If Not Add(m_oDba) Then Return False
			Else
                Return True
			End If
			
			' The commit runs only after the scenario row and all link rows were inserted; an
			' early return from Add skips it.
			If Not m_oDba.CommitTrans Then
				m_err.CheckExecIsOk(m_oDba, ToString())
				Return False
			End If
			Return True
		Catch excpt As COMException
			m_err.SetError(excpt)
		Catch excpt As Exception
			m_err.SetError(20900, excpt.Message, "")
		End Try
		Return False
	End Function
	
	Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        ' Init appends the row's TName, so the first row of each scenario supplies one task, and
        ' GetAllFromRs_ adds the rest.
        Init(rs.fieldsInt("ScenarioId", 0), rs.fieldsInt("FuncId", 0), rs.fieldsInt("ScenarioType", 0), rs.fieldsInt("ShowType", 0), rs.fieldsInt("State", 0), rs.fieldsText("TName"), rs.fieldsInt("Layout", 0))
    End Sub
	
	Public Function ToXml(ByRef xml As String) As Boolean
		Try
			Dim doc As XmlDocument = New XmlDocument
			' ScenarioId and FuncId are not written; FromXml gets the id from Save and the FuncId
			' from its caller.
			Dim node As XmlElement = doc.CreateElement("MbScenario")
			With node
				.SetAttribute("ScenarioType", ScenarioType)
				.SetAttribute("ShowType", ShowType)
				.SetAttribute("State", State)
                .SetAttribute("Layout", Layout)
			End With
			
			Dim pages As EsMbPages = New EsMbPages(m_oConnState, "")
			Dim strXml As String = ""
			If Not pages.GetByScenarioId(ScenarioId) Then
				m_err.SetError(pages.ErrNumber, pages.ErrDescription, "")
				Return False
			End If
			If Not pages.ToXml(strXml) Then
				m_err.SetError(pages.ErrNumber, pages.ErrDescription, "")
				Return False
			End If
			' Setting InnerXml replaces any children, so the MbTasks element must be appended
			' after this line.
			node.InnerXml = strXml
			
			If Tasks.Count > 0 Then
				Dim tasksNode As XmlNode = node.AppendChild(doc.CreateElement("MbTasks"))
				For Each task As String In Tasks
					' Empty names are skipped so that each TaskName element has text.
					If String.IsNullOrEmpty(task) Then Continue For
					tasksNode.AppendChild(doc.CreateElement("TaskName")).InnerText = task
				Next
			End If
			
			xml = node.OuterXml
			Return True
		Catch excpt As COMException
			m_err.SetError(excpt)
			Return False
		Catch excpt As Exception
			m_err.SetError(-1, excpt.Message, "")
			Return False
		End Try
	End Function
	
	Public Function FromXml(ByRef node As XmlElement, ByVal iFuncId As Integer, ByVal tabs As ESRtTables, ByVal rtId As String) As Boolean
		Try
			If node Is Nothing Then Return True
			' Resetting the id makes Add draw a new id rather than insert the exported one.
			m_iScenarioId = 0
			m_iFuncId = iFuncId
            ' A missing or non-numeric attribute makes CInt throw, which ends in the generic catch
            ' and returns False.
            m_iScenarioType = CInt(node.GetAttribute("ScenarioType"))
            m_iShowType = CInt(node.GetAttribute("ShowType"))
            m_iState = CInt(node.GetAttribute("State"))
            m_iLayout = CInt(node.GetAttribute("Layout"))
			m_sRtId = rtId
            Dim tasksNode As XmlNode = node.SelectSingleNode("./MbTasks")
            If Not tasksNode Is Nothing Then
                For Each xnNode As XmlNode In tasksNode
                    If Not String.IsNullOrEmpty(xnNode.InnerText) Then Tasks.Add(xnNode.InnerText)
                Next
            End If
			
            ' The scenario is saved before its pages because EsMbPages.FromXml receives the
            ' ScenarioId assigned during Save.
            If Not Save() Then Return False
			
			Dim pages As EsMbPages = New EsMbPages(m_oConnState, "")
			If Not pages.FromXml(node.SelectSingleNode("MbPages"), m_iScenarioId, tabs) Then
				m_err.SetError(pages.ErrNumber, pages.ErrDescription, "")
				Return False
			End If
			
			Return True
		Catch excpt As COMException
			m_err.SetError(excpt)
		Catch excpt As Exception
			m_err.SetError(-1, excpt.Message, "")
		End Try
		Return False
	End Function
End Class

Public Class EsMbScenarios
	Inherits Bos(Of EsMbScenario)
	
	Public Sub New()
		MyBase.New(False, False)
	End Sub
	
	Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
		MyBase.New(connState, otherDb, False, False)
	End Sub
	
	Public Function GetByFuncId(ByVal FuncId As Integer) As Boolean
		Try
            m_err.Reset()
			Clear()
			
			Dim rtParams As New cESParams
			Dim rs As IESRecordset
			With rtParams
                .SetInt(0, "FuncId", FuncId, False, Nothing)
            End With
			' GetAllFromRs_ groups only consecutive rows with equal ScenarioId, so the rows of one
			' scenario must arrive next to each other.
			rs = m_oDba.SelectTable("ES_v_MbScenario", "*", rtParams, "ScenarioId", Nothing, Nothing)
			If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then Return False
			
			If rs.eof Then Return True
			GetAllFromRs_(rs)
			Return True
		Catch excpt As COMException
			m_err.SetError(excpt)
		Catch excpt As Exception
			m_err.SetError(-1, excpt.Message, "")
		End Try
		Return False
	End Function
	
	''' <summary>
	''' Example: rows (5,A), (5,B), (7,C) give two scenarios: 5 with tasks A and B, and 7 with task
	''' C.
	''' </summary>
	Private Sub GetAllFromRs_(ByVal rs As IESRecordset)
		Dim scenario As EsMbScenario = Nothing
		While Not rs.eof
			scenario = New EsMbScenario(m_oConnState)
			scenario.SetPropFromRs(rs)
			Add(scenario)
			rs.MoveNext()
			While Not rs.eof AndAlso rs.fieldsInt("ScenarioId") = scenario.ScenarioId
				' Unlike Init, this adds the name even when it is empty; ToXml later skips empty
				' names.
				scenario.Tasks.Add(rs.fieldsText("TName"))
				rs.MoveNext()
			End While
		End While
	End Sub
	
	Public Function ToXml(ByRef xml As String) As Boolean
		Try
			' An empty collection yields an empty string, not an empty MbScenarios element.
			If Count = 0 Then
				xml = ""
				Return True
			End If
			
			Dim strXml As String = ""
			Dim strXml1 As String = ""
			
			Dim doc As XmlDocument = New XmlDocument
			Dim rootNode As XmlElement = doc.CreateElement("MbScenario")
			Dim scenariosNode As XmlElement = doc.CreateElement("MbScenarios")
			Dim tmpNode As XmlElement
			For Each scenario As EsMbScenario In List
				If Not scenario.ToXml(strXml1) Then
					m_err.SetError(scenario.ErrNumber, scenario.ErrDescription, "")
					Return False
				End If
				' Each scenario's XML is parsed into the same document. Appending its root element
				' moves it into scenariosNode, which leaves the document empty for the next
				' LoadXml.
				doc.LoadXml(strXml1)
				tmpNode = doc.DocumentElement
				scenariosNode.AppendChild(tmpNode)
			Next
			
			rootNode.AppendChild(scenariosNode)
			' rootNode is only a wrapper, so its InnerXml is the whole MbScenarios element, tag
			' included.
			xml = rootNode.InnerXml
			Return True
		Catch excpt As COMException
			m_err.SetError(excpt)
		Catch excpt As Exception
			m_err.SetError(-1, excpt.Message, "")
		End Try
		Return False
	End Function
	
	Public Function FromXml(ByRef node As XmlElement, ByVal iFuncId As Integer, ByVal tabs As ESRtTables, ByVal rtId As String) As Boolean
		Try
			If node Is Nothing Then Return True
			' Every child must be an element; any other node type fails the cast and ends in the
			' generic catch.
			For Each tmpNode As XmlElement In node.ChildNodes
				If tmpNode.Name = "MbScenario" Then
					Dim scenario As EsMbScenario = New EsMbScenario(m_oConnState, "")
					' Each scenario saves itself as it is read, so earlier ones stay saved if a
					' later one fails; none is added to this collection.
					If Not scenario.FromXml(tmpNode, iFuncId, tabs, rtId) Then
						m_err.SetError(scenario.ErrNumber, scenario.ErrDescription, "")
						Return False
					End If
				End If
			Next
			Return True
		Catch excpt As COMException
			m_err.SetError(excpt)
		Catch excpt As Exception
			m_err.SetError(-1, excpt.Message, "")
		End Try
		Return False
	End Function
End Class
