using Autodesk.Revit.UI.Events;

namespace ZenneNia.Extentions.Utilities.RevitDialogs
{
    /// <summary>
    /// Answers Revit's dialogs that a modeless form would otherwise have the user close.
    /// </summary>
    public static class RevitDialogSupressor
    {
        public const string NoGoodViewFoundDialogId = "TaskDialog_No_Good_View_Found";
        /// <summary>Revit's TaskDialogResult.Close.</summary>
        private const int TaskDialogResultClose = 8;

        /// <summary>Closes the "no good view found" dialog (shown when elements are selected that no open view shows).</summary>
        public static void Application_DialogBoxShowing_NoGoodViewFound(object sender, DialogBoxShowingEventArgs e)
        {
            TaskDialogShowingEventArgs taskDialog = e as TaskDialogShowingEventArgs;
            if (taskDialog != null && taskDialog.DialogId == NoGoodViewFoundDialogId)
                e.OverrideResult(TaskDialogResultClose);
        }
    }
}
