namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// A string key with an integer value, serialisable to XML (unlike KeyValuePair).
    /// </summary>
    public class StringIntPair
    {
        public string Key { get; set; }
        public int Value { get; set; }
    }
}
