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
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Sub New(ByRef comObj As Object)
            m_obj = comObj
        End Sub
#End If

        ''' <summary>
        ''' The flag limits release to one time; later calls only set it again.
        ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed AndAlso m_obj IsNot Nothing Then
                ESWeb10.PubWeb.ReleaseComObject(m_obj)
            End If
            Me.disposed = True
        End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End If

    End Class
End Namespace
