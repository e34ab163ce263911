''' <summary>
''' Numbers eleven card fields consecutively, from Name = 1 up to Photo = 11.
''' </summary>
Public Enum Enum_IdCardInfo '具体的意义就不用解释了，只要出现在数字公司领到的ESCARD2系列就都一样
    Name = 1
    Sex
    Ethnic
    BirthDay
    Addr
    Id
    StartDate
    EndDate
    Office
    NewAddr
    Photo '这项现在对应的是照片文件地址
End Enum
