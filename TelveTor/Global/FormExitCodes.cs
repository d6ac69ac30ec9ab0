namespace TelveTor.Global
{
    /// <summary>
    /// How a form was left, for the caller that decides what to do next.
    /// </summary>
    public enum FormExitCodes
    {
        ok = 0,
        ExitCode_AdjustView,
        ReloadFragment,
        SelectWall,
        pickNewWall,
        SuccessfulyLoadFromConfigParameterFile
    }
}
