using System;

// Markers that business-object classes and fields carry (cRelaMgr.cs, ESAttchField.cs,
// ESTaskScheduleMgr.cs). They only describe the object: nothing in the core reads them.

/// <summary>Which stamp a date field holds.</summary>
public enum Enum_DateType
{
    Creating = 0,
    Updating = 1
}

/// <summary>Marks the key field of an item and whether the database generates its value.</summary>
[AttributeUsage(AttributeTargets.Field | AttributeTargets.Property)]
public class ESPrimaryKeyAttribute : Attribute
{
    public bool IsKey;
    public bool AutoIncrease;
    public ESPrimaryKeyAttribute(bool isKey, bool autoIncrease)
    {
        IsKey = isKey;
        AutoIncrease = autoIncrease;
    }
}

/// <summary>Marks a date field that is stamped on create or on update.</summary>
[AttributeUsage(AttributeTargets.Field | AttributeTargets.Property)]
public class SpecialPropertyAttribute : Attribute
{
    public Enum_DateType DateType;
    public SpecialPropertyAttribute(Enum_DateType dateType)
    {
        DateType = dateType;
    }
}

/// <summary>Names the markup resource of a class.</summary>
[AttributeUsage(AttributeTargets.Class)]
public class ESMarkupAttribute : Attribute
{
    public string Name;
    public bool Inherited;
    public ESMarkupAttribute(string name, bool inherited)
    {
        Name = name;
        Inherited = inherited;
    }
}

/// <summary>Marks a class as an ES3 business object.</summary>
[AttributeUsage(AttributeTargets.Class)]
public class ES3ObjectAttribute : Attribute
{
}
