Option Strict Off
Namespace ESWeb10
    '<summary>
    '包装COM对象，以确保COM对象在过程结束后，能正常释放
    '<example>
    '<code>
    ' SUB P032
    '     using comobj as EsComWrapper(new EsComWrapper(oSrc))
    '         oSrc = CType(comobj.OBject,xxx
    '     EndUsing
    'End Sub
    '</code>
    '</example>
    '<bug>
    '该功能仅实现对COM组件进行简单包装，尚待进一步要求观察
    '</bug>    
    '</summary>
    Partial Public Class EsComWrapper
        Implements IDisposable
#Region "私有变量"
        Private m_obj As Object
        Private disposed As Boolean = False
#End Region

        ''' <summary>
        ''' The wrapper keeps the object passed in until Dispose hands it to
        ''' PubWeb.ReleaseComObject.
        ''' </summary>
        Public Sub New(ByRef comObj As Object)
            m_obj = comObj
        End Sub

        ''' <summary>
        ''' The flag limits release to one time; later calls only set it again.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed AndAlso m_obj IsNot Nothing Then
                ESWeb10.PubWeb.ReleaseComObject(m_obj)
            End If
            Me.disposed = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
