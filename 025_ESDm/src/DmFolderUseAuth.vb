''' <summary>
''' Holds permission flags and a grant record, each filled either from arguments through Init or
''' from a recordset row through SetPropFromRs, which only reads the named columns and forwards them
''' to Init. DmFolderUseAuth keeps just three flags. DmAuth also carries the grant id, folder id,
''' user or role and department scope, and its Key turns those into a value that identifies the
''' grant.
''' </summary>
Public Class DmFolderUseAuth

    ''' <summary>
    ''' The field defaults are False, but the constructor replaces them, so a new instance has r and
    ''' w True and m False unless arguments say otherwise.
    ''' </summary>
    Public r As Boolean = False
    Public w As Boolean = False
    Public m As Boolean = False 'manage auth

    Public Sub New(Optional ByVal r As Boolean = True, Optional ByVal w As Boolean = True)
        Init(r, w, False)
    End Sub


    Public Sub Init(Optional ByVal r As Boolean = True, Optional ByVal w As Boolean = True, Optional ByVal m As Boolean = False)
        Dim b As DmFolderUseAuth = Me
        ' b is just Me, so these assignments set this instance's fields; the parameters share the
        ' field names, which is why the fields need a qualifier.
        b.r = r : b.w = w : b.m = m
    End Sub

    ''' <summary>
    ''' 根据 rs 内容，设置本模块属性。rs 必须包括以下字段：R、W、M。
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <remarks></remarks>
    Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        ' The R, W and M values become Boolean as they are passed to Init, so a nonzero number
        ' sets the flag and zero clears it.
        Init(rs.fieldsInt("R"), rs.fieldsInt("W"), rs.fieldsInt("M"))
    End Sub

End Class

Public Class DmAuth
    Implements IBoHasKey
    '表示目录授权给某个人、某个角色、某个部门，同时也表示发布区某个产品被某个人、
    '某个部门、某个角色加入工作区。

    ''' <summary>目录授权。</summary>
    Public Sub New(Optional ByVal auth_id As Integer = 0,
                   Optional ByVal folder_id As Integer = 0,
                   Optional ByVal user_or_role As Integer = 0,
                   Optional ByVal user_id As Integer = 0,
                   Optional ByVal role_id As Integer = 0,
                   Optional ByVal dept_scope As Integer = 0,
                   Optional ByVal dept_ids As String = "",
                   Optional ByVal r As Boolean = True,
                   Optional ByVal w As Boolean = True,
                   Optional ByVal user_name As String = "",
                   Optional ByVal role_name As String = ""
              )
        Init(auth_id, folder_id, user_or_role, user_id, role_id, dept_scope, dept_ids, r, w, user_name, role_name)
    End Sub


    Public Sub Init(Optional ByVal auth_id As Integer = 0,
                   Optional ByVal folder_id As Integer = 0,
                   Optional ByVal user_or_role As Integer = 0,
                   Optional ByVal user_id As Integer = 0,
                   Optional ByVal role_id As Integer = 0,
                   Optional ByVal dept_scope As Integer = 0,
                   Optional ByVal dept_ids As String = "",
                   Optional ByVal r As Boolean = True,
                   Optional ByVal w As Boolean = True,
                   Optional ByVal user_name As String = "",
                   Optional ByVal role_name As String = ""
              )
        ' Every field is overwritten, including the names, so a reused instance keeps nothing from
        ' its previous grant except deptNames, which neither Init nor SetPropFromRs sets.
        With Me
            .authId = auth_id
            .folderId = folder_id
            .userOrRole = user_or_role
            .userId = user_id
            .roleId = role_id
            .deptScope = dept_scope
            .deptIds = dept_ids
            .r = r
            .w = w
            .userName = user_name
            .roleName = role_name
        End With
    End Sub

    ''' <summary>
    ''' 根据 rs 内容，设置本模块属性。rs 必须包括以下字段：AUTH_ID、FOLDER_ID、USER_OR_ROLE、USER_ID、ROLE_ID、DEPT_SCOPE、DEPT_IDS、R、W、USER_NAME、ROLE_NAME。
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <remarks></remarks>
    Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        ' R and W are read as numbers and become Boolean as they go into Init; DEPT_IDS, USER_NAME
        ' and ROLE_NAME are read as text.
        Init(rs.fieldsInt("AUTH_ID"),
                 rs.fieldsInt("FOLDER_ID"),
                 rs.fieldsInt("USER_OR_ROLE"),
                 rs.fieldsInt("USER_ID"),
                 rs.fieldsInt("ROLE_ID"),
                 rs.fieldsInt("DEPT_SCOPE"),
                 rs.fieldsText("DEPT_IDS"),
                 rs.fieldsInt("R"),
                 rs.fieldsInt("W"),
                 rs.fieldsText("USER_NAME"),
                 rs.fieldsText("ROLE_NAME")
            )

    End Sub

    ''' <summary>目录授权id表</summary>
    Public authId As Integer = 0
    Public folderId As Integer = 0
    ''' <summary>
    ''' Key reads 0 as a role grant, 1 as a user grant and 2 as the M prefix; this value decides
    ''' which of userId, roleId and deptIds count.
    ''' </summary>
    Public userOrRole As Integer = 0
    Public userId As Integer = 0
    Public roleId As Integer = 0
    Public deptScope As Integer = 0
    ''' <summary>
    ''' deptIds goes into the role key exactly as stored, so "3,7" and "7,3" produce different keys
    ''' for the same role.
    ''' </summary>
    Public deptIds As String = ""
    Public r As Boolean = False
    Public w As Boolean = False

    '动态信息表示
    ''' <summary>some extra info.</summary>
    Public userName As String = ""
    Public roleName As String = ""
    Public deptNames As String = ""

    '以下集合作为对象编号函数。
#Region "IBo_cols_method"
    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            ' Example: userOrRole 0, roleId 5 and deptIds "3,7" give "R|5|3,7"; userOrRole 1 and
            ' userId 12 give "U|12", ignoring role and departments.
            Select Case userOrRole
                Case 0
                    Return "R|" & roleId & "|" & deptIds
                Case 1
                    Return "U|" & userId
                Case 2 '功能暂时不支持，虽然 userOrRole 设置为 2了
                    Return "M|" & userId
                Case Else
                    ' Any other userOrRole returns the bare integer, not a string, so such a key
                    ' never equals one of the prefixed keys.
                    Return userOrRole
            End Select

        End Get
    End Property

#End Region
End Class
