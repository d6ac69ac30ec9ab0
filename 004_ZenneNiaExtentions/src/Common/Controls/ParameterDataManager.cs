using System.Collections.Generic;
using System.Windows.Forms;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// What the grid's columns hold: each parameter column's header shows the parameter's storage
    /// type and whether it is a type or instance parameter as its tool tip.
    /// </summary>
    public class ParameterDataManager
    {
        private readonly Dictionary<string, ParameterInfo> _parameters;

        public ParameterDataManager(Dictionary<string, ParameterInfo> parameters)
        {
            _parameters = parameters ?? new Dictionary<string, ParameterInfo>();
        }

        public void SetToolTips(ref DataGridView dataGridView)
        {
            foreach (DataGridViewColumn column in dataGridView.Columns)
            {
                ParameterInfo info;
                if (_parameters.TryGetValue(column.Name, out info) && info != null)
                    column.ToolTipText = column.Name + " [" + info.StorageType + (info.Instance ? "" : ", type") + (info.IsReadOnly ? ", read-only" : "") + "]";
            }
        }
    }
}
