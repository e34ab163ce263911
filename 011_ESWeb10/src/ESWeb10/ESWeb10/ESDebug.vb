' Collects timestamped begin or end trace entries in a shared buffer: Append adds one entry,
' Message returns all text so far, and Clear starts an empty buffer.
Option Explicit On 
Imports System.Text

Namespace ESWeb10.ESWeb10
Partial Public Class ESDebug
  Public msMsg As String
  Public m_sb As StringBuilder = New StringBuilder

  Public Sub Clear()
    m_sb = New StringBuilder()
  End Sub

  Public Sub Append(s As String, Optional isEnd As Boolean = False, Optional NewLine As Boolean = True)
    m_sb.Append(s)
    ' Milliseconds are padded to three digits, so 7 ms becomes "007".
    Dim sn As String = Now().ToString() + ":" + Format(DateTime.Now.Millisecond, "000")
    If isEnd Then
      m_sb.Append(" end at " + sn)
    Else
      m_sb.Append(" begin at " + sn)
    End If
    If NewLine Then
      m_sb.Append(vbCrLf)
    End If
  End Sub

  Public Function Message() As String
    Return m_sb.ToString()
  End Function

End Class
End Namespace
