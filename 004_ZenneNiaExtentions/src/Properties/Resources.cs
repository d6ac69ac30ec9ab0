namespace ZenneNia.Extentions.Properties
{
    /// <summary>The add-in's resource table (named by the alias R in ElementInfoControlerModify2); the code reads no entry of it.</summary>
    internal static class Resources
    {
    }
}
