''' <summary>
''' How the conditions of a filter are joined; the value is stored in the "op" attribute of the
''' saved conditions XML, where "0" is read back as AND.
''' </summary>
Public Enum CDBEnumADOFltr_Op
    eOpAnd = 0
    eOpOr = 1
End Enum
