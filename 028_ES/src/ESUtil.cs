/// <summary>
/// Edition checks of the product's suites. Whether a suite (such as the encrypted cloud
/// documents) is in use is an edition check: it stays in force, and no suite is in use here.
/// </summary>
public static class ESUtil
{
    public static bool IsUseEncryptFile(CESTypeConnState st, ESEnum_Suite suite)
    {
        return false;
    }
}

public enum ESEnum_Suite
{
    ESCloudDocs
}
