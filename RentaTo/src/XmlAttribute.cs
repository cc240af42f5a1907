namespace RentaTo
{
    public enum E_DataSource
    {
        PostData = 0,
        QueryString = 1,
        Cookie = 2,
        HTTPHeader = 3,
        ResourceFile = 4,
        HiddenInput = 5
    }

    /// <summary>
    /// Request building reads only RawData and ExternalData; other types give no value.
    /// </summary>
    public enum E_DataType
    {
        RawData = 0,
        ExternalData = 1,
        HashData = 2
    }


}
