' Declares operation-type codes: unknown 0, fill 1, dataQuery 2, stdQry 3.
Imports ESSaveToStr
Imports ESGroupPara
Imports CESEXCUTETYPE = CLDBCommon.CESEXCUTETYPE

Public Class EsMbConst

	Public Enum Enum_FuncOpType
		unknown = 0
		''' <summary>
		''' 填
		''' </summary>
		''' <remarks></remarks>
		fill = 1
		dataQuery = 2
		stdQry = 3
	End Enum

End Class
