using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;

namespace ZenneNia.Extentions.BIDGUI.BidDataFormMultiConfiguration
{
    /// <summary>
    /// The configuration controller of the modeless BID data form: a configuration opened in its
    /// combo box is shown at once (read from the model at the host's next idle event), with its
    /// saved sort and filter.
    /// </summary>
    public class MulticonfigurationController_Modless : MultiConfigurationController
    {
        public MulticonfigurationController_Modless(string configurationFolder)
            : base(configurationFolder)
        {
        }

        public override void CloseDataRefresh()
        {
            TaskExecutor.ExecuteTaskModalOrModless(base.CloseDataRefresh, _bidData.ModelessDomainName);
        }
    }
}
