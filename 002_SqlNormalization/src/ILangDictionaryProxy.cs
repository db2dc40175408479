namespace SqlNormalization
{
    public interface ILangDictionaryProxy
    {
        string LocalizedFormat(string text);
    }
}
