''' <summary>
''' Signature for handlers of the header cell's check-box click event.
''' </summary>
Public Delegate Sub DataGridViewCheckBoxHeaderEventHander(ByVal sender As Object, ByVal args As DataGridViewCheckBoxHeaderEventArgs)
