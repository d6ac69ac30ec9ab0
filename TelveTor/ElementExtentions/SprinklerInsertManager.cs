namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// Places the sprinklers of a virtual grid; they are hosted as the grid's air terminals are.
    /// </summary>
    public class SprinklerInsertManager : DiffuserInsertManager
    {
    }
}
