/*
 * Holds the SortMark configurations, each deserialized from a file, in the Configs list, which
 * stays null until a caller assigns it.
 */
using ZenneNia.Extentions.Common.ConfigurationFiles;
using System.Collections.Generic;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controllers
{
  public class SMConfigsController
  {
    private string _path;

    public List<DeserializedObjectFromFile<SMConfig>> Configs
    {
      get { return _configs; }
      set { _configs = value; }
    }
    private List<DeserializedObjectFromFile<SMConfig>> _configs = null;

    public SMConfigsController(string path)
    {
    }
  }
}
