Imports System.Web
Imports ADODB
Imports CLDBCOMMON


Namespace ESWeb10
Partial Public Class EsComWrapper
  Implements IDisposable
  Private m_comObj As Object
  Private m_disposedValue As Boolean = False        ' To detect redundant calls
  ''' <summary>
  ''' The caller's reference is kept and released once on Dispose.
  ''' </summary>
  Public Sub New(ByRef comObj As Object)
    m_comObj = comObj
  End Sub

  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_disposedValue Then
      If Not m_comObj Is Nothing Then
       Call Global.ESWeb10.ESWeb10.PubWeb.ReleaseComObject(m_comObj)
      End If
    End If
    ' Set even when nothing was held, so a repeated Dispose never releases the COM object a second
    ' time.
    Me.m_disposedValue = True
  End Sub

  ' A derived class should not be able to override this method.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
End Namespace
