namespace TelveTor.ElementExtentions.StorageClasses
{
    /// <summary>A saved name/value pair (the C# form of the VB PelreLiaSerialization.KeyValue).</summary>
    public class KeyValue
    {
        public string Key;
        public string Value;

        public KeyValue()
        {
        }

        public KeyValue(string key, string value)
        {
            Key = key;
            Value = value;
        }
    }
}
